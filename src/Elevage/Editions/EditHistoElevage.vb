' Represents a historised livestock edition and loads collections of them from the "ede" schema,
' where each edition points at a third party (tiers) by number and type, at an optional external
' linked object, at a year and at an issuing organisation. Rows from stored procedures fill an
' entity through FillEntityFromDataRow; saving goes through ede.Action_EDI_HISTO, and the
' follow-up items (Suivis) are saved after an insert and before an update or delete. The third
' party, cheptel, order and invoice are each loaded lazily behind a flag the first time they are
' read. Changing CodeExterne or Tiers clears the cached third party, so the next read reloads it.
' The collection class wraps several stored-procedure or view queries in the same connect, fill
' and disconnect sequence.
Option Explicit On
Option Infer On
Option Strict On

Imports GallaTor.FastSerializer
Imports GallaTor.Extensions
Imports GallaTor.Data

Imports GallaTor.UI.Core

Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Data.SqlServer
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Security
Imports Microsoft.Data.SqlClient
Imports Microsoft.Extensions.DependencyInjection
Imports Lordaren.Data
Imports Lordaren.Core.Data
Imports Lordaren.InterServices.Objets
Imports Lordaren.Core.Objets
Imports Lordaren.Core.Entities
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Facturation.Objets
Imports Lordaren.Elevage.Editions.Publipostages

Namespace Elevage.Editions

#Region "EditHistoElevage object"

   ''' <summary>
   ''' Classe métier représentant une édition historisée.
   ''' </summary>
   <Serializable()>
   Public NotInheritable Class EditHistoElevage
      Inherits BaseLordarenEditHisto
      Implements ITiersInformation

#Region "Private Variables"
      ''' <summary>
      ''' Edition year, required by OnValidating and sent to the database as its two-digit notation;
      ''' it is serialized, unlike the related cheptel, order and invoice.
      ''' </summary>
      Private _Annee As Annee
      ''' <summary>
      ''' Third-party type that goes with the number in CodeExterne; together they form the
      ''' IdentifiantTiers used to load the third party.
      ''' </summary>
      Private _TypeTiers As TypeTiersEnum
      ''' <summary>
      ''' True once LoadRelatedTiers has run or Tiers was set, so the loader is not asked again; it
      ''' is serialized along with _Tiers, so a copy keeps its cached third party.
      ''' </summary>
      Private _Loaded_Tiers As Boolean
      Private _Tiers As Tiers
      ''' <summary>
      ''' These lazily loaded links are not written by InternalSerializeOwnedData, so a deserialized
      ''' copy starts with every flag False and reloads each link on first access.
      ''' </summary>
      <NonSerialized()> Private _Loaded_RelatedCheptel As Boolean
      <NonSerialized()> Private _RelatedCheptel As Cheptel
      <NonSerialized()> Private _Loaded_RelatedCommande As Boolean
      <NonSerialized()> Private _RelatedCommande As Commande
      <NonSerialized()> Private _Loaded_RelatedFacture As Boolean
      <NonSerialized()> Private _RelatedFacture As Facture
#End Region


#Region "Construction/Destruction/Initialisation/Serialisation"

      ''' <summary>
      ''' Entity created in code; the four rules passed to the base set the authorisation needed for
      ''' each operation.
      ''' </summary>
      Public Sub New()
         MyBase.New(RegleAutorisationEntite.Autorisation_SiDroitObjet, RegleAutorisationEntite.Autorisation_SiDroitWrite, RegleAutorisationEntite.Autorisation_SiDroitWrite, RegleAutorisationEntite.Autorisation_SiDroitWrite)
      End Sub
      ''' <summary>
      ''' Builds an entity from a database row; Load passes rowPosition 1 because each query here
      ''' returns a single row.
      ''' </summary>
      Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
         MyBase.New(RegleAutorisationEntite.Autorisation_SiDroitObjet, RegleAutorisationEntite.Autorisation_SiDroitWrite, RegleAutorisationEntite.Autorisation_SiDroitWrite, RegleAutorisationEntite.Autorisation_SiDroitWrite, dRow, rowPosition)
      End Sub

      ''' <summary>
      ''' Constructeur de désérialisation utilisant <seealso cref="GallaTor.FastSerializer"/>.
      ''' </summary>
      Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
         ' Deserialization goes through the base; this class's own fields are restored in
         ' InternalDeserializeOwnedData.
         MyBase.New(info, context)
      End Sub

      <SecurityCritical()>
      Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
         ' Nothing is added here; the class-specific data travels through
         ' InternalSerializeOwnedData.
         MyBase.GetObjectData(info, context)
      End Sub


      ''' <summary>
      ''' Sérialise les donnée de l'objet spécifiques à cette classe.
      ''' </summary>
      ''' <param name="writer">The <see cref="GallaTor.FastSerializer.SerializationWriter">writer.</see></param>
      ''' <param name="context">The context.</param>
      Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
         If writer Is Nothing Then Throw New ArgumentNullException(NameOf(writer))
         ' Base data is written first, then this class's fields, in the exact order
         ' InternalDeserializeOwnedData reads them back.
         MyBase.InternalSerializeOwnedData(writer, context)

         writer.WriteObject(_Annee)
         ' The enum is written as an optimized Int32, so the reader must use ReadOptimizedInt32
         ' and cast back.
         writer.WriteOptimized(CType(_TypeTiers, Int32))
         writer.Write(_Loaded_Tiers)
         writer.WriteObject(_Tiers)
      End Sub

      ''' <summary>
      ''' Désérialise les donnée de l'objet spécifiques à cette classe.
      ''' </summary>
      ''' <param name="reader">The <see cref="GallaTor.FastSerializer.SerializationReader">reader.</see></param>
      ''' <param name="context">The context.</param>
      Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
         If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))
         ' Reads mirror the writes in InternalSerializeOwnedData: year, type, loaded flag, third
         ' party; changing one side without the other corrupts the stream.
         MyBase.InternalDeserializeOwnedData(reader, context)

         With reader
            _Annee = CType(.ReadObject(), Annee)
            _TypeTiers = CType(.ReadOptimizedInt32(), TypeTiersEnum)
            _Loaded_Tiers = .ReadBoolean()
            _Tiers = CType(.ReadObject(), Tiers)
         End With
      End Sub


#Region "ITiersInformation"
      ''' <summary>
      ''' Denomination Tiers.
      ''' </summary>
      Public ReadOnly Property DenominationTiers As String Implements ITiersInformation.DenominationTiers
         Get
            ' Every ITiersInformation property triggers the lazy load and returns an empty string
            ' when no third party is found, never Nothing.
            LoadRelatedTiers()
            If _Tiers IsNot Nothing Then Return _Tiers.DenominationTiers
            Return String.Empty
         End Get
      End Property

      ''' <summary>
      ''' Denomination courte du tiers.
      ''' </summary>
      Public ReadOnly Property DenominationCourteTiers As String Implements ITiersInformation.DenominationCourteTiers
         Get
            LoadRelatedTiers()
            If _Tiers IsNot Nothing Then Return _Tiers.DenominationCourteTiers
            Return String.Empty
         End Get
      End Property

      ''' <summary>
      ''' Commune du tiers.
      ''' </summary>
      Public ReadOnly Property CommuneTiers As String Implements ITiersInformation.CommuneTiers
         Get
            LoadRelatedTiers()
            If _Tiers IsNot Nothing Then Return _Tiers.Commune
            Return String.Empty
         End Get
      End Property

      ''' <summary>
      ''' Identifiant unique du tiers.
      ''' </summary>
      Public ReadOnly Property IdentifiantTiers As String Implements ITiersInformation.IdentifiantTiers
         Get
            LoadRelatedTiers()
            If _Tiers IsNot Nothing Then Return _Tiers.IdentifiantTiers
            Return String.Empty
         End Get
      End Property
#End Region

#End Region

#Region "Base members"
      Protected Overrides ReadOnly Property ReloadDataRow As DataRow
         Get
            ' Reload reruns the single-row read by the current primary key.
            Return ReadData(Id)
         End Get
      End Property

      Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
         Get
            ' Every write of this entity goes through a new "ede" data worker.
            Return NewEdeDataWorker.NewInstance()
         End Get
      End Property

      ''' <summary>
      ''' Writes the history through ede.Action_EDI_HISTO ("I", "U" or "D"); an insert gives back the
      ''' new IdEditHisto, a delete removes the follow-ups too.
      ''' </summary>
      Protected Overrides Function InternalSaveEntityToDatabase(ByVal mode As String) As Boolean
         ' When no external link is set, id 0 with NoLink is sent, so the procedure always
         ' receives both link parameters.
         Dim link As EditLinkedObjectElevage = If(ExternalLink, New EditLinkedObjectElevage(0, LinkedObject.NoLink))
         ' The year goes through null propagation, so a missing year sends whatever FillParameter
         ' makes of Nothing instead of throwing.
         Dim sqlResult As QueryResult = ExecuteNonQuery(CommandType.StoredProcedure, "ede.Action_EDI_HISTO",
            New SqlParameter("@MODE", mode), New SqlParameter("@IdEditHisto", Id),
            New SqlParameter("@NumeroTiers", FillParameter(CodeExterne)), New SqlParameter("@TypeTiers", CType(_TypeTiers, Int32)),
            New SqlParameter("@CdEdition", CodeModele), New SqlParameter("@TypeEdition", CType(TypeEdition, Int32)),
            New SqlParameter("@ExtLinkID", link.Id), New SqlParameter("@ExtLinkType", CType(link.TypeObjet, Int32)),
            New SqlParameter("@CdAnnee", FillParameter(_Annee?.Notation2Chiffres)), New SqlParameter("@CdOrganisme", FillParameter(CodeOrganisme)))
         ' The outcome of the procedure call is turned into the save result by the base helper.
         Return ProcessEntityWithUpdateResults(sqlResult)
      End Function

      ''' <summary>
      ''' After an insert the new Id exists, so each follow-up that is not marked deleted gets it as
      ''' CodeEditHisto before being saved.
      ''' </summary>
      Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
         For Each suivi As EditHistoSuiviElevage In Suivis
            If suivi.DataState <> GallaTor.Objets.Core.DataState.Deleted Then
               suivi.CodeEditHisto = Id
               ' The first follow-up that fails to save stops the loop and returns False, so the
               ' base step is not reached.
               If Not suivi.SaveToDatabase() Then
                  Return False
               End If
            End If
         Next
         Return MyBase.DependanceUpdateAfterAdding()
      End Function

      ''' <summary>
      ''' Follow-ups are saved before the parent update only when they were loaded and the
      ''' collection is dirty; a clean or unloaded collection is left alone.
      ''' </summary>
      Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
         If LoadedSuivis Then
            If Suivis IsNot Nothing Then
               If Suivis.IsDirty AndAlso Not Suivis.SaveToDatabase() Then Return False
            End If
         End If
         Return MyBase.DependanceUpdateBeforeModifying()
      End Function

      ''' <summary>
      ''' Unlike the update path, this does not check LoadedSuivis; a dirty collection is saved
      ''' before the parent row is deleted.
      ''' </summary>
      Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
         If Suivis IsNot Nothing Then
            If Suivis.IsDirty AndAlso Not Suivis.SaveToDatabase() Then Return False
         End If
         Return MyBase.DependanceUpdateBeforeDeleting()
      End Function

      ''' <summary>
      ''' Builds the entity from a row; each column is applied only when not DBNull, so missing
      ''' columns keep their defaults.
      ''' </summary>
      Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
         If dRow Is Nothing Then Throw New ArgumentNullException(NameOf(dRow))

         ' Création du LinkedObject et initialisation à NoLink
         ExternalLink = New EditLinkedObjectElevage(0, LinkedObject.NoLink)

         ' The link is reset to NoLink before the base fill, so a row without ExtLinkID or
         ' ExtLinkType leaves an empty link rather than one from an earlier row.
         MyBase.FillEntityFromDataRow(dRow, rowPosition)

         ' IdEditHisto becomes the database primary key through the base setter, not through a
         ' public property.
         If Not dRow.IsNull("IdEditHisto") Then SetObjectDatabasePrimaryKeyValue(CType(dRow("IdEditHisto"), Int32))
         ' NumeroTiers correspond au champ CodeExterne de la table de données.
         If Not dRow.IsNull("NumeroTiers") Then CodeExterne = dRow("NumeroTiers").ToString()
         ' Code du modele d'édition.
         If Not dRow.IsNull("CdEdition") Then CodeModele = CType(dRow("CdEdition"), Int32)
         ' Type d'Edition (Pons/Lettre/Courier/Etiquettes).
         If Not dRow.IsNull("TypeEdition") Then TypeEdition = CType(dRow("TypeEdition"), ModeEdition)

         ' Objet Lié externe (à gérer "à part").
         If Not dRow.IsNull("ExtLinkID") Then ExternalLink.Id = CType(dRow("ExtLinkID"), Int32)
         ' The two link columns are read separately, so a row with only one of them yields a
         ' partial link, for example id 12 with type NoLink.
         If Not dRow.IsNull("ExtLinkType") Then ExternalLink.TypeObjet = CType(dRow("ExtLinkType"), LinkedObject)

         If Not dRow.IsNull("TypeTiers") Then _TypeTiers = CType(dRow("TypeTiers"), TypeTiersEnum)
         ' Assigned through the Annee property, so change notifications fire while filling.
         If Not dRow.IsNull("CdAnnee") Then Annee = New Annee(dRow("CdAnnee").ToString())
         If Not dRow.IsNull("CdOrganisme") Then CodeOrganisme = dRow("CdOrganisme").ToString()
         ' Forces the next tiers read to reload, since CodeExterne and _TypeTiers may have just
         ' changed.
         _Loaded_Tiers = False
      End Sub

      ''' <summary>
      ''' Validation runs the base checks, then the follow-ups are loaded, then year and
      ''' organisation are checked in that order.
      ''' </summary>
      Protected Overrides Sub OnValidating(e As ValidatingEventArgs)
         If e Is Nothing Then Throw New ArgumentNullException(NameOf(e))
         MyBase.OnValidating(e)

         ' Charger les suivis pour vérification !
         LoadRelatedSuivis()

         ' Only the first missing field is reported: a missing year stops before the organisation
         ' check.
         If _Annee Is Nothing Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'année de cette édition historisée est obligatoire !")
            e.Validated = False
            Exit Sub
         End If

         If Organisme Is Nothing Then
            UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "L'organisme émetteur de cette édition historisée est obligatoire !")
            e.Validated = False
            Exit Sub
         End If

      End Sub

      Public Overrides ReadOnly Property IdentiteEntiteMetier As String
         Get
            ' The identity shown for the entity is the numeric Id formatted with the invariant
            ' culture.
            Return Id.ToNumberInvariantString()
         End Get
      End Property

      Public Overrides ReadOnly Property TypeEntiteMetier As String
         Get
            Return "Edition historisée"
         End Get
      End Property

      ''' <summary>
      ''' Setting a new third-party number drops the cached Tiers so the next read loads the one
      ''' that matches.
      ''' </summary>
      Public Overrides Property CodeExterne As String
         Get
            Return MyBase.CodeExterne
         End Get
         Set(ByVal value As String)
            ' The comparison is ordinal through String.Equals; an unchanged value raises no events
            ' and keeps the cache.
            If Not CodeExterne.Equals(value) Then
               ' All tiers-derived properties are announced together, since they all come from the
               ' same cached third party.
               OnPropertyChanging("Tiers", "DenominationTiers", "DenominationCourteTiers", "CommuneTiers", "IdentifiantTiers")
               _Tiers = Nothing
               _Loaded_Tiers = False
               MyBase.CodeExterne = value
               OnPropertyChanged("Tiers", "DenominationTiers", "DenominationCourteTiers", "CommuneTiers", "IdentifiantTiers")
            End If
         End Set
      End Property

      ''' <summary>
      ''' Typed view of the base follow-up collection; the cast assumes the base holds an
      ''' EditHistoSuiviElevageCollection, as LoadRelatedSuivis sets it.
      ''' </summary>
      Public Shadows ReadOnly Property Suivis As EditHistoSuiviElevageCollection
         Get
            Return CType(MyBase.Suivis, EditHistoSuiviElevageCollection)
         End Get
      End Property

      ''' <summary>
      ''' Loads the follow-ups at most once; the in-progress check stops a reentrant call made while
      ''' loading.
      ''' </summary>
      Protected Overrides Sub LoadRelatedSuivis()
         If LoadingSuiviEncours OrElse LoadedSuivis Then Exit Sub
         BeginLoadingSuivi()
         Try
            If Suivis IsNot Nothing Then
               ' The handler is removed from the old collection before it is replaced, so the
               ' discarded collection no longer raises Suivis change notifications on this entity.
               RemoveHandler CType(Suivis, Global.System.ComponentModel.IBindingList).ListChanged, New ListChangedEventHandler(AddressOf HandleSubCollectionsListChanged)
            End If
            ' The follow-ups are fetched by this edition's Id, so a not-yet-saved edition loads
            ' whatever the database returns for its current Id.
            InternalSetSuivis(EditHistoSuiviElevageCollection.Load(Id))
            AddHandler CType(Suivis, Global.System.ComponentModel.IBindingList).ListChanged, New ListChangedEventHandler(AddressOf HandleSubCollectionsListChanged)
         Finally
            ' In the Finally block, so the loading state is ended even when the load throws;
            ' otherwise later calls would exit early for good.
            EndLoadingSuivi()
         End Try
      End Sub


      ''' <summary>
      ''' Resolves the edition model from the livestock catalogue and throws with the requested id
      ''' rather than returning Nothing.
      ''' </summary>
      Protected Overrides Function GiveModele(ByVal idModele As Int32) As BaseModeleEdition
         Dim modele As ElevageModeleEdition = ElevageEditionsCatalogue.NewInstance().GetEdition(idModele)
         If modele Is Nothing Then Throw New InvalidOperationException("Impossible de charger le modèle d'édition <IdEdition={0}> pour l'afficher dans <EditHisto>.".ToFormatInvariant(idModele))
         Return modele
      End Function
#End Region

#Region "Public properties"

      ''' <summary>
      ''' L'année à laquelle l'édition historisée a été émise.
      ''' </summary>
      Public Property Annee As Annee
         Get
            Return _Annee
         End Get
         Set(ByVal value As Annee)
            ' Object.Equals handles Nothing on either side, so setting the same year, or Nothing
            ' twice, raises no event.
            If Not Object.Equals(_Annee, value) Then
               OnPropertyChanging("Annee")
               _Annee = value
               OnPropertyChanged("Annee")
            End If
         End Set
      End Property

      ''' <summary>
      ''' Shadows only retype access; both accessors forward to the base without extra logic.
      ''' </summary>
      Public Shadows Property Organisme As Organisme
         Get
            Return MyBase.Organisme
         End Get
         Set(ByVal value As Organisme)
            MyBase.Organisme = value
         End Set
      End Property

      Public Shadows Property CodeOrganisme As String
         Get
            Return MyBase.CodeOrganisme
         End Get
         Set(ByVal value As String)
            MyBase.CodeOrganisme = value
         End Set
      End Property

      ''' <summary>
      ''' Récupération d'une instance de la classe EditLinkedObjectElevage contenant les informations d'objets liés de l'édition.
      ''' </summary>
      Public Shadows Property ExternalLink As EditLinkedObjectElevage
         Get
            ' The cast assumes the stored link is the livestock type, which FillEntityFromDataRow
            ' and the setter provide.
            Return CType(MyBase.ExternalLink, EditLinkedObjectElevage)
         End Get
         Set(value As EditLinkedObjectElevage)
            MyBase.ExternalLink = value
         End Set
      End Property

      ''' <summary>
      ''' Retourne le cheptel lié.
      ''' </summary>
      Public ReadOnly Property LinkedCheptel As Cheptel
         Get
            ' The cheptel, invoice and order properties each load at most once per instance, then
            ' return the cached value, Nothing included.
            LoadRelatedCheptel()
            Return _RelatedCheptel
         End Get
      End Property

      ''' <summary>
      ''' Retourne la Facture liée.
      ''' </summary>
      Public ReadOnly Property LinkedFacture As Facture
         Get
            LoadRelatedFacture()
            Return _RelatedFacture
         End Get
      End Property

      ''' <summary>
      ''' Retourne la Commande liée.
      ''' </summary>
      Public ReadOnly Property LinkedCommande As Commande
         Get
            LoadRelatedCommande()
            Return _RelatedCommande
         End Get
      End Property

      ''' <summary>
      ''' Retourne le Tiers lié.
      ''' </summary>
      Public Property Tiers As Tiers
         Get
            ' Reading Tiers may trigger the loader and, if nothing is found, clear CodeExterne.
            LoadRelatedTiers()
            Return _Tiers
         End Get
         Set(ByVal value As Tiers)
            ' The code and type come from the value's NumeroTiers; Nothing or a value without
            ' NumeroTiers gives an empty code and type 0.
            Dim codeTiers As String = If(value Is Nothing OrElse value.NumeroTiers Is Nothing, String.Empty, value.NumeroTiers.Numero)
            Dim typeTiers As TypeTiersEnum = If(value Is Nothing OrElse value.NumeroTiers Is Nothing, CType(0, TypeTiersEnum), value.NumeroTiers.TypeTiers)
            ' Change is detected on the number only: a third party with the same number but
            ' another type leaves the entity unchanged.
            If Not Object.Equals(CodeExterne, codeTiers) Then
               OnPropertyChanging("Tiers", "DenominationTiers", "DenominationCourteTiers", "CommuneTiers", "IdentifiantTiers")
               _Tiers = value
               _TypeTiers = typeTiers
               ' MyBase.CodeExterne is used instead of this class's setter, which would clear
               ' _Tiers and the loaded flag just set.
               MyBase.CodeExterne = codeTiers
               ' The assigned object becomes the cache, so no loader call follows.
               _Loaded_Tiers = True
               OnPropertyChanged("Tiers", "DenominationTiers", "DenominationCourteTiers", "CommuneTiers", "IdentifiantTiers")
            End If
         End Set
      End Property

      ''' <summary>
      ''' Récupération du modèle Arsoe associé à cette édition.
      ''' </summary>
      Public Shadows ReadOnly Property Modele As ElevageModeleEdition
         Get
            Return CType(MyBase.Modele, ElevageModeleEdition)
         End Get
      End Property

      ''' <summary>
      ''' Retourne une collection d'éditions historisées formatée pour affichage.
      ''' </summary>
      Public ReadOnly Property EditHistoViewCollection As EditHistoViewElevageCollection
         Get
            ' The data state is locked while building the view collection, so creating the views
            ' does not alter this entity's DataState; the same lock id releases it.
            Dim dataStateLockId As Guid = LockDateStateValue()
            Dim editHistoViews As EditHistoViewElevageCollection = EditHistoViewElevageCollection.NewInstance(Me)
            UnlockDataStateValue(dataStateLockId)
            Return editHistoViews
         End Get
      End Property

#End Region

#Region "Private Methods"

      ''' <summary>
      ''' Looks up the tiers once through the ITiersLoader service using CodeExterne and _TypeTiers;
      ''' GetRequiredService throws if no loader is registered.
      ''' </summary>
      Private Sub LoadRelatedTiers()
         If _Loaded_Tiers Then Exit Sub
         Dim loaderTiers As ITiersLoader = ServiceProviderServiceExtensions.GetRequiredService(Of ITiersLoader)(Services)
         _Tiers = loaderTiers.LoadTiers(New IdentifiantTiers(CodeExterne, _TypeTiers))
         If _Tiers Is Nothing Then
            ' When nothing is found, the number is cleared through the CodeExterne setter, which
            ' itself resets the loaded flag when the value changes.
            CodeExterne = String.Empty
         End If
         ' Set after the clearing above on purpose: the setter sets the flag back to False, and
         ' without this line every read would query the loader again.
         _Loaded_Tiers = True
      End Sub

      Private Sub LoadRelatedCheptel()
         If _Loaded_RelatedCheptel Then Exit Sub
         ' Unlike the order and invoice, the cheptel is looked up from "FR" and CodeExterne, not
         ' from ExternalLink.Id; any other link type gives Nothing.
         _RelatedCheptel = If(ExternalLink.TypeObjet <> LinkedObject.Cheptel, Nothing, Cheptel.Load(New IdentifiantCheptel("FR", CodeExterne)))
         _Loaded_RelatedCheptel = True
      End Sub

      Private Sub LoadRelatedCommande()
         If _Loaded_RelatedCommande Then Exit Sub
         ' Loaded by ExternalLink.Id only when the link type is Commande; the flag is set even for
         ' Nothing, so a missing order is not queried again.
         _RelatedCommande = If(ExternalLink.TypeObjet <> LinkedObject.Commande, Nothing, Commande.Load(ExternalLink.Id))
         _Loaded_RelatedCommande = True
      End Sub

      Private Sub LoadRelatedFacture()
         If _Loaded_RelatedFacture Then Exit Sub
         ' Same pattern for invoices: ExternalLink.Id is used only when the link type is Facture.
         _RelatedFacture = If(ExternalLink.TypeObjet <> LinkedObject.Facture, Nothing, Facture.Load(ExternalLink.Id))
         _Loaded_RelatedFacture = True
      End Sub

      ''' <summary>
      ''' Relays list changes in the follow-up collection as a Suivis property change on this
      ''' entity.
      ''' </summary>
      Private Sub HandleSubCollectionsListChanged(sender As Object, e As ListChangedEventArgs)
         Dim IsProcessingMajSync As Boolean = UpdatableDataEntity.GetElementIsProcessingMajSync(e)

         If sender Is Suivis Then
            ' During a synchronisation update, the change is raised without altering DataState, so
            ' syncing does not make the edition look modified.
            If IsProcessingMajSync Then
               OnPropertyChangedWithKeepDatastate("Suivis")
            Else
               OnPropertyChanged("Suivis")
            End If
         End If

      End Sub

      ''' <summary>
      ''' Single-row read by id through the "ede" worker, shared by Load and ReloadDataRow.
      ''' </summary>
      Private Shared Function ReadData(ByVal idEditHisto As Int32) As DataRow
         Return NewEdeDataWorker.NewInstance().
                        GetDataRow(CommandType.StoredProcedure, "ede.sp_get_EDI_HISTO_Id",
                                   New SqlParameter("@IdEditHisto", idEditHisto)
                                   )
      End Function

#End Region


      Public Shared Function Load(ByVal idEditHisto As Int32) As EditHistoElevage
         Dim dRow As DataRow = ReadData(idEditHisto)
         ' A missing row returns Nothing instead of throwing.
         Return If(dRow Is Nothing, Nothing, New EditHistoElevage(dRow, 1))
      End Function

      ''' <summary>
      ''' Charge une instance de la classe <see cref="EditHistoElevage"/> en fonction de son objet lié
      ''' </summary>
      Public Shared Function Load(ByVal extLink As EditLinkedObjectElevage) As EditHistoElevage
         ' Looks up the edition attached to a linked object by id and type; if no row comes back,
         ' the result is Nothing.
         If extLink Is Nothing Then Throw New ArgumentNullException(NameOf(extLink))
         Dim dRow As DataRow = NewEdeDataWorker.NewInstance().
                                GetDataRow(CommandType.StoredProcedure, "ede.sp_get_EDI_HISTO_ExtLink",
                                           New SqlParameter("@ExtLinkID", extLink.Id),
                                           New SqlParameter("@ExtLinkType", extLink.TypeObjet))

         Return If(dRow Is Nothing, Nothing, New EditHistoElevage(dRow, 1))
      End Function

   End Class

#End Region

#Region "EditHistoElevageCollection object"

   ''' <summary>
   ''' Collection of historised editions; its static Load overloads each run one query and fill the
   ''' collection from the resulting table.
   ''' </summary>
   <Serializable()>
   Public NotInheritable Class EditHistoElevageCollection
      Inherits BaseUpdatableDataEntityCollection(Of EditHistoElevage)
#Region "Méthodes/Propriétés d'instance"

      Private Sub New()
         MyBase.New()
      End Sub
      Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
         Get
            ' Saves of the collection use the same "ede" worker as the single entity.
            Return NewEdeDataWorker.NewInstance()
         End Get
      End Property

      ''' <summary>
      ''' Constructeur de désérialisation utilisant <seealso cref="GallaTor.FastSerializer"/>.
      ''' </summary>
      Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
         MyBase.New(info, context)
      End Sub

      <SecurityCritical()>
      Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
         MyBase.GetObjectData(info, context)
      End Sub
#End Region


#Region "Shared Methodes"
      ''' <summary>
      ''' Génération d'une nouvelle instance d'une Collection d'Editions historisées.
      ''' </summary>
      Public Shared Function NewInstance() As EditHistoElevageCollection
         Return New EditHistoElevageCollection
      End Function

      ''' <summary>
      ''' Génération d'une nouvelle instance d'une Collection d'Editions historisées à partir d'un résultat de requête.
      ''' </summary>
      Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of EditHistoElevage)) As EditHistoElevageCollection
         Dim tmp As EditHistoElevageCollection = NewInstance()
         ' Fills a new collection from entities already in memory, with no database read.
         tmp.InitializeCollection(queryResult)
         Return tmp
      End Function

      ''' <summary>
      ''' Chargement de la collection d'éditions historisées en fonction de l'objet lié.
      ''' </summary>
      ''' <param name="extLink">The ext link.</param>
      ''' <returns>Une Collection d'éditions historisées</returns>
      Public Shared Function Load(ByVal extLink As EditLinkedObjectElevage) As EditHistoElevageCollection
         Return InternalLoad(extLink, Nothing)
      End Function

      ''' <summary>
      ''' Chargement de la collection d'éditions historisées en fonction de l'objet lié.
      ''' </summary>
      ''' <param name="extLink">The ext link.</param>
      ''' <param name="handler">The <see cref="EventHandler{GallaTor.Data.DataProcessingEventArgs}">handler</see> of the <seealso cref="GallaTor.Data.DataProcessingEventArgs">event raised.</seealso></param>
      ''' <returns>Une Collection d'éditions historisées</returns>
      Public Shared Function Load(ByVal extLink As EditLinkedObjectElevage, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         Return InternalLoad(extLink, handler)
      End Function


      ''' <summary>
      ''' Charge la Collection d'éditions historisées en fonction d'un tiers.
      ''' </summary>
      ''' <param name="ti">Instance du tiers pour lequel les éditions historisées seront chargées.</param>
      ''' <returns>Une Collection d'éditions historisées</returns>
      Public Shared Function Load(ByVal ti As Tiers) As EditHistoElevageCollection
         Return InternalLoad(ti, Nothing)
      End Function

      ''' <summary>
      ''' Charge la Collection d'éditions historisées en fonction d'un tiers.
      ''' </summary>
      ''' <param name="ti">Instance du tiers pour lequel les éditions historisées seront chargées.</param>
      ''' <param name="handler">The <see cref="EventHandler{GallaTor.Data.DataProcessingEventArgs}">handler</see> of the <seealso cref="GallaTor.Data.DataProcessingEventArgs">event raised.</seealso></param>
      ''' <returns>Une Collection d'éditions historisées</returns>
      Public Shared Function Load(ByVal ti As Tiers, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         Return InternalLoad(ti, handler)
      End Function

      Public Shared Function Load(ByVal ti As Tiers, ByVal orga As Organisme) As EditHistoElevageCollection
         Return InternalLoad(ti, orga, Nothing)
      End Function

      Public Shared Function Load(ByVal ti As Tiers, ByVal orga As Organisme, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         Return InternalLoad(ti, orga, handler)
      End Function

      ''' <summary>
      ''' Charge la Collection d'éditions historisées en fonction de l'identifiant du modèle publipostage et du mode d'impression.
      ''' </summary>
      ''' <param name="idModele">The id modele.</param>
      ''' <param name="modeEdit">Le mode d'impression de l'édition.</param>
      ''' <returns>Une Collection d'éditions historisées</returns>
      Public Shared Function Load(ByVal idModele As IdPublipostage, ByVal modeEdit As ModeEdition) As EditHistoElevageCollection
         Return InternalLoad(idModele, modeEdit, Nothing)
      End Function

      ''' <summary>
      ''' Charge la Collection d'éditions historisées en fonction de l'identifiant du modèle publipostage et du mode d'impression.
      ''' </summary>
      ''' <param name="idModele">The id modele.</param>
      ''' <param name="modeEdit">Le mode d'impression de l'édition.</param>
      ''' <param name="handler">The <see cref="EventHandler{GallaTor.Data.DataProcessingEventArgs}">handler</see> of the <seealso cref="GallaTor.Data.DataProcessingEventArgs">event raised.</seealso></param>
      Public Shared Function Load(ByVal idModele As IdPublipostage, ByVal modeEdit As ModeEdition, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         Return InternalLoad(idModele, modeEdit, handler)
      End Function

      ''' <summary>
      ''' Charge une collection d'éditions historisées à relancer.
      ''' </summary>
      ''' <param name="nombreJours">Le nombre de jours à remonter pour rechercher les éditions.</param>
      ''' <param name="idEdition">L'identifiant de l'édition à rechercher (0 Pour toutes les éditions).</param>
      ''' <param name="an">L'année à considérer.</param>
      ''' <returns>Une collection d'éditions historisées pour affichage.</returns>
      Public Shared Function LoadARelancer(ByVal nombreJours As Int32, ByVal idEdition As Int32, ByVal an As Annee, ByVal maxRecords As Int32) As EditHistoElevageCollection
         Return InternalLoadARelancer(nombreJours, idEdition, an, maxRecords, Nothing)
      End Function

      ''' <summary>
      ''' Charge une collection d'éditions historisées à relancer.
      ''' </summary>
      ''' <param name="nombreJours">Le nombre de jours à remonter pour rechercher les éditions.</param>
      ''' <param name="idEdition">L'identifiant de l'édition à rechercher (0 Pour toutes les éditions).</param>
      ''' <param name="an">L'année à considérer.</param>
      ''' <param name="handler">A <see cref="EventHandler(Of DataProcessingEventArgs)" /> to connect data processing events. Can be <c>null</c>.</param>
      ''' <returns>Une collection d'éditions historisées pour affichage.</returns>
      Public Shared Function LoadARelancer(ByVal nombreJours As Int32, ByVal idEdition As Int32,
                                           ByVal an As Annee, ByVal maxRecords As Int32, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         Return InternalLoadARelancer(nombreJours, idEdition, an, maxRecords, handler)
      End Function


      ''' <summary>
      ''' The shared loading pattern: connect events, read the table, fill, disconnect; the handler
      ''' receives both the worker's and the collection's progress events.
      ''' </summary>
      Private Shared Function InternalLoad(ByVal extLink As EditLinkedObjectElevage, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         If extLink Is Nothing Then Throw New ArgumentNullException(NameOf(extLink))
         Dim worker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
         Dim tmpColl As EditHistoElevageCollection = NewInstance()

         ConnectDataProcessingEvents(tmpColl, worker, handler)
         Dim dtbl As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "ede.sp_getcol_EDI_HISTO_ExtLink",
                                                     New SqlParameter("@ExtLinkID", extLink.Id),
                                                     New SqlParameter("@ExtLinkType", extLink.TypeObjet)
                                                     )
         ' A Nothing table makes the result Nothing, not an empty collection, so callers must test
         ' for Nothing.
         If dtbl Is Nothing Then
            tmpColl = Nothing
         Else
            ' Fill with True builds one entity per row of the table.
            tmpColl.Fill(True, dtbl)
         End If
         ' Disconnection runs on the returned variable, which is Nothing when the query gave no
         ' table.
         DisconnectDataProcessingEvents(tmpColl, worker, handler)
         Return tmpColl
      End Function

      ''' <summary>
      ''' Both third-party parameters come from ti.NumeroTiers, which is read without a null check.
      ''' </summary>
      Private Shared Function InternalLoad(ByVal ti As Tiers, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         If ti Is Nothing Then Throw New ArgumentNullException(NameOf(ti))
         Dim worker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
         Dim tmpColl As EditHistoElevageCollection = NewInstance()

         ConnectDataProcessingEvents(tmpColl, worker, handler)
         Dim dtbl As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "ede.sp_getcol_EDI_HISTO_Tiers",
                                                     New SqlParameter("@TypeTiers", ti.NumeroTiers.TypeTiers),
                                                     New SqlParameter("@NumeroTiers", ti.NumeroTiers.Numero)
                                                     )
         If dtbl Is Nothing Then
            tmpColl = Nothing
         Else
            tmpColl.Fill(True, dtbl)
         End If
         DisconnectDataProcessingEvents(tmpColl, worker, handler)
         Return tmpColl
      End Function

      ''' <summary>
      ''' Narrows the third-party query to one issuing organisation, passed by IdOrganisme; both
      ''' arguments are required.
      ''' </summary>
      Private Shared Function InternalLoad(ByVal ti As Tiers, ByVal orga As Organisme, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         If ti Is Nothing Then Throw New ArgumentNullException(NameOf(ti))
         If orga Is Nothing Then Throw New ArgumentNullException(NameOf(orga))
         Dim worker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
         Dim tmpColl As EditHistoElevageCollection = NewInstance()

         ConnectDataProcessingEvents(tmpColl, worker, handler)
         Dim dtbl As DataTable = worker.GetDataTable(handler, CommandType.StoredProcedure, "ede.sp_getcol_EDI_HISTO_TiersOrganisme ",
                                                     New SqlParameter("@TypeTiers", ti.NumeroTiers.TypeTiers),
                                                     New SqlParameter("@NumeroTiers", ti.NumeroTiers.Numero),
                                                     New SqlParameter("@CdOrganisme", orga.IdOrganisme)
                                                     )
         If dtbl Is Nothing Then
            tmpColl = Nothing
         Else
            tmpColl.Fill(True, dtbl)
         End If
         DisconnectDataProcessingEvents(tmpColl, worker, handler)
         Return tmpColl
      End Function

      ''' <summary>
      ''' Both arguments must be set: Aucun or NonDefini throws before any query runs.
      ''' </summary>
      Private Shared Function InternalLoad(ByVal idModele As IdPublipostage, ByVal modeEdit As ModeEdition, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         If idModele = IdPublipostage.Aucun Then Throw New ArgumentException("Le mode d'édition doit être défini pour cette opération")
         If modeEdit = ModeEdition.NonDefini Then Throw New ArgumentException("Le mode d'édition doit être défini pour cette opération")
         Dim worker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
         Dim tmpColl As EditHistoElevageCollection = NewInstance()

         ConnectDataProcessingEvents(tmpColl, worker, handler)
         ' Both enums are formatted into the SQL text as integers with the invariant culture
         ' against the V_EDI_HISTO view, rather than passed as SqlParameter values.
         Dim dtbl As DataTable = worker.GetDataTable(handler, CommandType.Text, "SELECT * FROM ede.V_EDI_HISTO WHERE((CdEdition = {0}) AND (TypeEdition = {1}));".ToFormatInvariant(CType(idModele, Int32), CType(modeEdit, Int32)))
         If dtbl Is Nothing Then
            tmpColl = Nothing
         Else
            tmpColl.Fill(True, dtbl)
         End If
         DisconnectDataProcessingEvents(tmpColl, worker, handler)
         Return tmpColl
      End Function

      ''' <summary>
      ''' Collects editions awaiting a reply from the view collection, then takes the EditHisto
      ''' entity of each view.
      ''' </summary>
      Private Shared Function InternalLoadARelancer(ByVal nombreJours As Int32, ByVal idEdition As Int32,
                                                    ByVal an As Annee, ByVal maxRecords As Int32, ByVal handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoElevageCollection
         If an Is Nothing Then Throw New ArgumentNullException(NameOf(an))
         Dim worker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
         Dim tmpColl As EditHistoElevageCollection = NewInstance()
         ConnectDataProcessingEvents(tmpColl, worker, handler)
         ' The cut-off date is now minus nombreJours days, for example 30 gives editions from 30
         ' days back; the fourth argument is passed as Nothing.
         For Each view As EditHistoViewElevage In EditHistoViewElevageCollection.LoadAttenteReponse(DateTime.Now.AddDays(nombreJours * -1), idEdition, an, Nothing, handler)
            ' And binds tighter than Or, so an edition is added when maxRecords is 0 or the count
            ' is still below a positive maxRecords; with 3, the first three views are kept, and a
            ' negative value adds nothing.
            If maxRecords = 0 Or tmpColl.Count < maxRecords And maxRecords > 0 Then
               tmpColl.Add(view.EditHisto)
            End If
         Next
         ' The worker created above runs no query here; it exists only so the connect and
         ' disconnect calls match the other loaders.
         DisconnectDataProcessingEvents(tmpColl, worker, handler)
         Return tmpColl
      End Function

#End Region

   End Class

#End Region

End Namespace
