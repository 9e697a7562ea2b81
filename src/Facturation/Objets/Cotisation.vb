Imports System.Reflection
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  ''' <summary>
  ''' Cotisation annuelle d'un cheptel pour un type de cotisation : les éléments de calcul
  ''' (effectifs, UBE, boucles, mouvements, abonnements), l'adresse de facturation et les articles
  ''' facturés, régénérés à partir du type. Enregistrée par ede.Action_COT_COTISATION.
  ''' </summary>
  <Serializable()>
  Partial Public Class Cotisation
    Inherits NewEdeUpdatableDataEntity

#Region " Champs "

    ''' <summary>Coefficients UBE d'un ovin ou caprin reproducteur et d'un animal engraissé.</summary>
    Private Const CoefUbeReproducteur As Decimal = 0.15D
    ''' <summary>
    ''' Worked example: 20 lambs fattened last year give 20 × 0.05 = 1.00 UBE; a reproducer counts
    ''' three times as much at 0.15.
    ''' </summary>
    Private Const CoefUbeEngraissement As Decimal = 0.05D

    ''' <summary>Les propriétés enregistrées telles quelles : colonnes de ede.COT_COTISATION et paramètres de ede.Action_COT_COTISATION.</summary>
    Private Shared ReadOnly ChampsStockes As PropertyInfo() =
      ("AdherantNotificationElectronique AvecAbonnementCpb AvecAbonnementNotifElectronique AvecCaisseCoupDurVolaille " &
       "AvecCvoBovins AvecCvoCaprins AvecCvoOvins AvecCvoOvinsCaprins AvecCvoVolaille AvecDocumentCirculationOC " &
       "AvecFactBouclesN10 AvecFactBouclesN98 AvecFactBouclesNaissanceBovins AvecFactBouclesR2 AvecFactBouclesR2Conv " &
       "AvecFactBouclesR2Elec AvecFactMouvements AvecFactVeauxCPB AvecForfaitCvoBovins AvecForfaitCvoOC " &
       "AvecForfaitElevageBovin AvecForfaitElevageBovinGds AvecForfaitElevageGdsOC AvecForfaitElevageVolaille AvecForfaitOC " &
       "AvecNewForfaitCvoOC AvecNombreBovins AvecPartAsda AvecPartAsdaJaune AvecPartAsdaVerte AvecPartAsdaVerteJaune " &
       "AvecPartCaisseCoupDur AvecPartCaisseSolidarite AvecPartEde AvecPartFdsea AvecPartFmse AvecPartFmseOC AvecPartGds " &
       "AvecPartGdsAsdaRech AvecPartGdsOC AvecRemboursementN98 AvecRemise AvecRemiseNotifElectronique " &
       "EstAbonneEstElevageBovin EstAbonneEstElevageOvin EstAbonneFtp EstAbonneSiteNeutreBovin EstAbonneSiteNeutreOvin " &
       "CaprinsEngraissesAnneePassee CaprinsLaitNesAnneePassee CaprinsLaitReproducteurs CaprinsViandeNesAnneePassee CaprinsViandeReproducteurs " &
       "OvinsEngraissesAnneePassee OvinsLaitNesAnneePassee OvinsLaitReproducteurs OvinsViandeNesAnneePassee OvinsViandeReproducteurs " &
       "NombreBouclesN10Fdx NombreBouclesN10Hdx NombreBouclesN98 NombreBouclesR2Conv NombreBouclesR2Fdx NombreBouclesR2Hdx " &
       "NombreBovins NombreCaisseCoupDurVolaille NombreDocumentCirculationOC NombreMouvementElectronique NombreMouvementIgnore " &
       "NombreMouvementPapier NombrePagesLivreBovins NombreTotalN98 NombreVeauxCPB QuantiteRemise UbeAutreBovins UbeVache " &
       "Categorie CodeOrganismePrestation Commentaire ModeNombreBovins SecteurCL TypeFacture " &
       "FactureAnnule FactureDestinataire1 FactureDestinataire2 FactureComplementAdresse FactureAdresseVoie " &
       "FactureDistributionSpeciale FactureCodePostal FactureCommune FacturePays " &
       "DateEditionLivreBovin DateMinimumAboNotifBovin DateValeur").Split(" "c).Select(Function(n) GetType(Cotisation).GetProperty(n)).ToArray()

    ''' <summary>
    ''' Needed by RegenererArticles, Prestation, MontantCvoForfaitHT, SimulationCvoOvinCaprinHT and
    ''' saving, which all read it without a null check; it is set by the typed constructor, by
    ''' FillEntityFromDataRow or by deserialization.
    ''' </summary>
    Private _TypeCotisation As TypeCotisation
    ' Sans initialiseur : le constructeur de chargement les remplit avant que les initialiseurs ne s'exécutent.
    Private _Articles As CotisationArticleCollection
    ''' <summary>
    ''' Feeds the CVOV quantity in RegenererArticles; nothing here reads it from the database, and
    ''' every fill from a row resets it to empty, so it must be filled before articles are
    ''' regenerated.
    ''' </summary>
    Private _DetailVolailles As DetailCotisationVolailleCollection
    ''' <summary>
    ''' Backing field of NombreBovins, kept separate so the setter can raise change notifications
    ''' only on a real change.
    ''' </summary>
    Private _NombreBovins As Decimal
    Private _FactureAnnule As Boolean
    ''' <summary>
    ''' NonSerialized, so a deserialized copy always starts with the flag False even if the source
    ''' was mid-reload.
    ''' </summary>
    <NonSerialized()> Private _IsDataReloading As Boolean

#End Region

#Region " Constructeurs "

    ''' <summary>
    ''' The row and serialization constructors do not call this one, so _Articles and
    ''' _DetailVolailles are set instead by FillEntityFromDataRow and InternalDeserializeOwnedData.
    ''' </summary>
    Protected Sub New()
      _Articles = New CotisationArticleCollection
      _DetailVolailles = New DetailCotisationVolailleCollection
    End Sub

    ''' <summary>Nouvelle cotisation d'un type : ses articles sont créés par RegenererArticles.</summary>
    Public Sub New(typCotis As TypeCotisation)
      ' Me.New runs first so both collections exist; a null type then throws
      ' ArgumentNullException, and the articles stay empty until RegenererArticles is called.
      Me.New()
      ArgumentNullException.ThrowIfNull(typCotis)
      _TypeCotisation = typCotis
    End Sub

    ''' <summary>
    ''' The row and its position go unchanged to the base constructor, which builds the entity from
    ''' the row.
    ''' </summary>
    Protected Sub New(dRow As DataRow, rowPosition As Integer)
      MyBase.New(dRow, rowPosition)
    End Sub

    ''' <summary>
    ''' Deserialization path; the owned data is restored by InternalDeserializeOwnedData, not here.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
      MyBase.New(info, context)
    End Sub

#End Region

#Region " Sérialisation "

    ''' <summary>
    ''' Only delegates to the base; the cotisation's own values travel through
    ''' InternalSerializeOwnedData.
    ''' </summary>
    Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
      MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Write order: base data, each ChampsStockes value in array order, then type, tiers, year,
    ''' census year, amount left to pay, articles, poultry details. InternalDeserializeOwnedData
    ''' reads in exactly this order, so adding, removing or moving a value on one side only shifts
    ''' every value after it.
    ''' </summary>
    Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
      MyBase.InternalSerializeOwnedData(writer, context)
      ' ChampsStockes is built once from a fixed name list, so writer and reader walk the
      ' properties in the same sequence.
      For Each p As PropertyInfo In ChampsStockes
        writer.WriteObject(p.GetValue(Me))
      Next
      writer.WriteObject(_TypeCotisation)
      writer.WriteObject(NumeroTiers)
      writer.WriteObject(Annee)
      writer.WriteObject(AnneeRecensementOC)
      writer.WriteObject(FactureRestePayer)
      ' Both collections are written as plain arrays and rebuilt into fresh collections on
      ' reading.
      writer.WriteObject(_Articles.ToArray())
      writer.WriteObject(_DetailVolailles.ToArray())
    End Sub

    ''' <summary>
    ''' Mirror of InternalSerializeOwnedData: each ReadObject takes the next value in the order it
    ''' was written.
    ''' </summary>
    Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
      MyBase.InternalDeserializeOwnedData(reader, context)
      For Each p As PropertyInfo In ChampsStockes
        ' Each value goes back to the property it was written from, matched only by position in
        ' ChampsStockes.
        p.SetValue(Me, reader.ReadObject())
      Next
      _TypeCotisation = DirectCast(reader.ReadObject(), TypeCotisation)
      NumeroTiers = DirectCast(reader.ReadObject(), IdentifiantCheptel)
      Annee = DirectCast(reader.ReadObject(), Annee)
      AnneeRecensementOC = DirectCast(reader.ReadObject(), Annee)
      ' Assigns the backing field because FactureRestePayer is a read-only property.
      _FactureRestePayer = CDec(reader.ReadObject())
      ' A new collection is needed since the deserialization constructor skips the parameterless
      ' one, leaving both fields unset.
      _Articles = New CotisationArticleCollection
      _Articles.AddRange(DirectCast(reader.ReadObject(), CotisationArticle()))
      _DetailVolailles = New DetailCotisationVolailleCollection
      _DetailVolailles.AddRange(DirectCast(reader.ReadObject(), DetailCotisationVolaille()))
    End Sub

#End Region

#Region " Chargement "

    Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)
      ArgumentNullException.ThrowIfNull(dRow)
      ' IdCotisation becomes the primary key, later used by ReloadDataRow and sent as
      ' @IdCotisation on save.
      SetObjectDatabasePrimaryKeyValue(CInt(dRow("IdCotisation")))
      For Each p As PropertyInfo In ChampsStockes
        ' A null column is skipped, so the property keeps whatever value it already had instead of
        ' being reset to its default.
        If dRow.IsNull(p.Name) Then Continue For
        Dim value As Object = dRow(p.Name)
        ' Convert.ChangeType cannot produce a DateOnly, so date columns arrive as DateTime and are
        ' cut down with FromDateTime; DateEditionLivreBovin is a Date and takes the ChangeType
        ' branch.
        If p.PropertyType Is GetType(DateOnly) Then
          value = DateOnly.FromDateTime(CDate(value))
        Else
          ' Converts the column value to the exact property type with the invariant culture, e.g.
          ' an integer column into the Byte of NombrePagesLivreBovins; a value that cannot convert
          ' throws.
          value = Convert.ChangeType(value, p.PropertyType, Globalization.CultureInfo.InvariantCulture)
        End If
        p.SetValue(Me, value)
      Next
      ' The type is read again only when there is none yet or the row names another one; a row
      ' with the same type id keeps the current instance and skips a database read.
      If _TypeCotisation Is Nothing OrElse _TypeCotisation.IdTypeCotisation <> CInt(dRow("IdTypeCotisation")) Then
        _TypeCotisation = TypeCotisation.Load(CInt(dRow("IdTypeCotisation")))
      End If
      NumeroTiers = New IdentifiantCheptel(dRow("CdPays").ToString, dRow("NumeroTiers").ToString)
      Annee = New Annee(CInt(dRow("CdAnnee")))
      ' A null census year gives Nothing, which saving sends through FillParameter.
      AnneeRecensementOC = If(dRow.IsNull("AnneeRecensementOC"), Nothing, New Annee(CInt(dRow("AnneeRecensementOC"))))
      ' No facture amount reads as 0, matching the rule stated on FactureRestePayer.
      _FactureRestePayer = If(dRow.IsNull("FactureRestePayer"), 0D, CDec(dRow("FactureRestePayer")))
      ' Articles are re-read from the database on every fill, replacing any unsaved articles held
      ' in memory.
      _Articles = CotisationArticleCollection.Load(Me)
      _DetailVolailles = New DetailCotisationVolailleCollection
    End Sub

    Protected Overrides ReadOnly Property ReloadDataRow As DataRow
      Get
        Return ReadData(CInt(DatabasePrimaryKeyValue))
      End Get
    End Property

    ''' <summary>
    ''' Shared by LoadId and ReloadDataRow; it returns Nothing when no cotisation has that
    ''' identifier.
    ''' </summary>
    Private Shared Function ReadData(idCotisation As Integer) As DataRow
      Return NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_COT_COTISATION_Id",
          New SqlParameter("@IdCotisation", idCotisation))
    End Function

    ''' <summary>La cotisation d'identifiant donné, ou Nothing.</summary>
    Friend Shared Function LoadId(idCotisation As Integer) As Cotisation
      Dim dRow As DataRow = ReadData(idCotisation)
      Return If(dRow Is Nothing, Nothing, New Cotisation(dRow, 1))
    End Function

    ''' <summary>
    ''' The flag is raised for the length of the base reload; Finally clears it even when the reload
    ''' throws, so IsDataReloading cannot stay True.
    ''' </summary>
    Public Overrides Sub Reload()
      _IsDataReloading = True
      Try
        MyBase.Reload()
      Finally
        _IsDataReloading = False
      End Try
    End Sub

    ''' <summary>Vrai pendant la relecture de la cotisation.</summary>
    Protected ReadOnly Property IsDataReloading As Boolean
      Get
        Return _IsDataReloading
      End Get
    End Property

    ''' <summary>La cotisation d'un tiers pour un type de cotisation ; Nothing s'il n'en a pas.</summary>
    Public Shared Function Load(numeroTiers As IdentifiantTiers, typCotis As TypeCotisation) As Cotisation
      ' Both arguments are required and throw ArgumentNullException when missing.
      ArgumentNullException.ThrowIfNull(numeroTiers)
      ArgumentNullException.ThrowIfNull(typCotis)
      ' Only the tiers number and type id are sent; the country code of numeroTiers plays no part
      ' in the lookup.
      Dim dRow As DataRow = NewEdeDataWorker.NewInstance.GetDataRow(CommandType.StoredProcedure, "ede.sp_get_COT_COTISATION_TiersType",
          New SqlParameter("@NumeroTiers", numeroTiers.Numero),
          New SqlParameter("@IdTypeCotisation", typCotis.IdTypeCotisation))
      If dRow Is Nothing Then Return Nothing
      Return New Cotisation(dRow, 1)
    End Function

#End Region

#Region " Enregistrement "

    ''' <summary>
    ''' Builds the parameters of ede.Action_COT_COTISATION: mode, key, type, tiers, year and census
    ''' year, then one parameter per stored property; the procedure's result goes through
    ''' ProcessEntityWithUpdateResults.
    ''' </summary>
    Protected Overrides Function InternalSaveEntityToDatabase(mode As String) As Boolean
      Dim params As New List(Of SqlParameter) From {
        New SqlParameter("@MODE", mode),
        New SqlParameter("@IdCotisation", FillParameter(DatabasePrimaryKeyValue)),
        New SqlParameter("@IdTypeCotisation", _TypeCotisation.IdTypeCotisation),
        New SqlParameter("@CdPays", NumeroTiers.CodePays),
        New SqlParameter("@NumeroTiers", NumeroTiers.Numero),
        New SqlParameter("@CdAnnee", Annee.AnneeNumber),
        New SqlParameter("@AnneeRecensementOC", FillParameter(AnneeRecensementOC?.AnneeNumber))}
      ' Each parameter is named "@" plus the property name, so a name added to ChampsStockes needs
      ' a matching procedure parameter and a column of the same name, because loading reads
      ' dRow(p.Name).
      params.AddRange(ChampsStockes.Select(Function(p) New SqlParameter("@" & p.Name, FillParameter(p.GetValue(Me)))))
      Return ProcessEntityWithUpdateResults(ExecuteNonQuery(CommandType.StoredProcedure, "ede.Action_COT_COTISATION", params.ToArray()))
    End Function

    ''' <summary>Enregistre les articles de la cotisation.</summary>
    Private Function SaveArticles() As Boolean
      ' Stops at the first article that fails and returns False; articles saved before it are not
      ' undone here.
      For Each art As CotisationArticle In _Articles
        If Not art.SaveToDatabase(Me, UpdateDataWorker) Then Return False
      Next
      Return True
    End Function

    ''' <summary>
    ''' On adding, the articles are saved after the cotisation itself is added.
    ''' </summary>
    Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
      Return SaveArticles()
    End Function

    ''' <summary>
    ''' On modifying, the articles are saved before the cotisation is modified, the reverse of the
    ''' adding order.
    ''' </summary>
    Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
      Return SaveArticles()
    End Function

#End Region

#Region " Identité "

    Public Overrides ReadOnly Property IdentiteEntiteMetier As String
      Get
        ' Either part becomes empty when missing, so a cotisation with no tiers still gives a
        ' string: a space followed by the four-digit year.
        Return String.Format("{0} {1}", If(NumeroTiers?.Numero, ""), If(Annee?.Notation4Chiffres, ""))
      End Get
    End Property

    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Cotisation"
      End Get
    End Property

#End Region

#Region " Méthodes métier "

    ''' <summary>
    ''' Recrée un article par article du type de cotisation : quantité par défaut (fixe, ou
    ''' volailles placées pour la CVO volaille), sélectionné sauf s'il est facultatif et non
    ''' activé par défaut, sans remise.
    ''' </summary>
    Public Sub RegenererArticles()
      ' Clearing drops every current article, with its selection, quantity and remise; nothing of
      ' the old articles is carried over.
      _Articles.Clear()
      For Each typArt As TypeCotisationArticle In _TypeCotisation.Articles
        Dim art As New CotisationArticle(typArt)
        ' For CVOV the quantity is the sum of poultry placed, e.g. details of 3000 and 1500 give
        ' 4500, and no details give 0; every other code takes the fixed quantity of the type
        ' article.
        art.NombreElement = If(typArt.CodeModeDecompte = "CVOV", _DetailVolailles.Sum(Function(d) d.Quantite), typArt.QuantiteFixe)
        ' A mandatory article is always selected; an optional one only if it is active by default.
        art.Selectionne = Not typArt.Facultatif OrElse typArt.FacultatifActiveDefaut
        _Articles.Add(art)
      Next
    End Sub

    ''' <summary>L'article de code de décompte donné, sélectionné ou non ; Nothing si la cotisation ne l'a pas.</summary>
    Public Function ArticlesTous(code As String) As CotisationArticle
      ' Returns the first article with that code when several share it.
      Return _Articles.FirstOrDefault(Function(a) a.CodeModeDecompte = code)
    End Function

    ''' <summary>
    ''' Passe la facture en prélèvement automatique ("P") quand le tiers a un mandat actif auprès de
    ''' l'organisme à la date de valeur. L'extracteur passe appliquerRemise à False et remise
    ''' lui-même les articles, créés après : seul ce cas est écrit.
    ''' </summary>
    Public Sub DeterminerPrelevementAuto(appliquerRemise As Boolean)
      ' A count above zero switches the facture type to "P"; a count of zero leaves TypeFacture as
      ' it was rather than clearing it.
      If CInt(NewEdeDataWorker.NewInstance.ExecuteScalar(CommandType.StoredProcedure, "ede.sp_getCount_COT_PRELEVEMENT_AUTO_Actif",
          New SqlParameter("@NumeroTiers", NumeroTiers.Numero),
          New SqlParameter("@CdOrganisme", CodeOrganismePrestation),
          New SqlParameter("@DtValeur", DateValeur))) > 0 Then
        TypeFacture = "P"
      End If
    End Sub

#End Region

#Region " Propriétés "

    Public ReadOnly Property TypeCotisation As TypeCotisation
      Get
        Return _TypeCotisation
      End Get
    End Property

    ''' <summary>
    ''' Reads through the type, so it throws when the cotisation has no type.
    ''' </summary>
    Public ReadOnly Property Prestation As Prestation
      Get
        Return _TypeCotisation.Prestation
      End Get
    End Property

    ''' <summary>Tous les articles, sélectionnés ou non.</summary>
    Public ReadOnly Property Articles As CotisationArticleCollection
      Get
        Return _Articles
      End Get
    End Property

    Public ReadOnly Property DetailVolailles As DetailCotisationVolailleCollection
      Get
        Return _DetailVolailles
      End Get
    End Property

    Public Property NumeroTiers As IdentifiantCheptel
    ''' <summary>Année de la cotisation : la campagne.</summary>
    Public Property Annee As Annee

    ''' <summary>La campagne : même valeur que Annee.</summary>
    Public ReadOnly Property Campagne As Annee
      Get
        ' Always returns Annee itself, so setting Annee changes Campagne too.
        Return Annee
      End Get
    End Property

    ''' <summary>L'organisme de la prestation ; seul son code est enregistré.</summary>
    Public Property Organisme As Organisme
      Get
        ' Every read loads the organisme again from its code; setting Nothing clears the code.
        Return Organisme.Load(CodeOrganismePrestation)
      End Get
      Set(value As Organisme)
        CodeOrganismePrestation = value?.IdOrganisme
      End Set
    End Property

    Public Property AnneeRecensementOC As Annee
    ''' <summary>Reste à payer de la facture de la cotisation (0 sans facture).</summary>
    Public ReadOnly Property FactureRestePayer As Decimal

    Public Property NombreBovins As Decimal
      Get
        Return _NombreBovins
      End Get
      Set(value As Decimal)
        ' Equal values return early, so observers are told only of real changes.
        If _NombreBovins = value Then Return
        OnPropertyChanging("NombreBovins")
        _NombreBovins = value
        OnPropertyChanged("NombreBovins")
      End Set
    End Property

    Public Property FactureAnnule As Boolean
      Get
        Return _FactureAnnule
      End Get
      Set(value As Boolean)
        ' Same early return as NombreBovins: no notification when the value does not change.
        If _FactureAnnule = value Then Return
        OnPropertyChanging("FactureAnnule")
        _FactureAnnule = value
        OnPropertyChanged("FactureAnnule")
      End Set
    End Property

    ''' <summary>
    ''' DeterminerPrelevementAuto sets it to "P" when an active mandate exists.
    ''' </summary>
    Public Property TypeFacture As String
    Public Property DateValeur As DateOnly
    Public Property CodeOrganismePrestation As String
    Public Property Categorie As String
    Public Property Commentaire As String
    Public Property ModeNombreBovins As String
    Public Property SecteurCL As String
    Public Property DateEditionLivreBovin As Date
    Public Property DateMinimumAboNotifBovin As DateOnly
    Public Property NombrePagesLivreBovins As Byte
    Public Property AvecNombreBovins As Boolean
    Public Property AdherantNotificationElectronique As Boolean

#Region " Adresse de facturation "
    Public Property FactureDestinataire1 As String
    Public Property FactureDestinataire2 As String
    Public Property FactureComplementAdresse As String
    Public Property FactureAdresseVoie As String
    Public Property FactureDistributionSpeciale As String
    Public Property FactureCodePostal As String
    Public Property FactureCommune As String
    Public Property FacturePays As String
#End Region

#Region " Parts et remises "
    Public Property AvecPartAsda As Boolean
    Public Property AvecPartAsdaVerte As Boolean
    Public Property AvecPartAsdaJaune As Boolean
    Public Property AvecPartAsdaVerteJaune As Boolean
    Public Property AvecPartCaisseSolidarite As Boolean
    Public Property AvecPartEde As Boolean
    Public Property AvecPartFdsea As Boolean
    Public Property AvecPartGds As Boolean
    Public Property AvecPartGdsAsdaRech As Boolean
    Public Property AvecPartFmse As Boolean
    Public Property AvecPartCaisseCoupDur As Boolean
    Public Property AvecPartGdsOC As Boolean
    Public Property AvecPartFmseOC As Boolean
    Public Property AvecRemise As Boolean
    Public Property AvecRemiseNotifElectronique As Boolean
    Public Property QuantiteRemise As Decimal
#End Region

#Region " Bovins "
    Public Property UbeVache As Decimal
    Public Property UbeAutreBovins As Decimal
    Public Property AvecCvoBovins As Boolean
    Public Property AvecForfaitCvoBovins As Boolean
    Public Property AvecForfaitElevageBovin As Boolean
    Public Property AvecForfaitElevageBovinGds As Boolean
    Public Property NombreMouvementElectronique As Integer
    Public Property NombreMouvementIgnore As Integer
    Public Property NombreMouvementPapier As Integer
    Public Property AvecFactMouvements As Boolean
    Public Property AvecRemboursementN98 As Boolean
    Public Property NombreTotalN98 As Integer
    Public Property NombreBouclesN98 As Short
    Public Property NombreBouclesN10Hdx As Short
    Public Property NombreBouclesN10Fdx As Short
    Public Property NombreBouclesR2Conv As Short
    Public Property NombreBouclesR2Hdx As Short
    Public Property NombreBouclesR2Fdx As Short
    Public Property AvecFactBouclesNaissanceBovins As Boolean
    Public Property AvecFactBouclesN98 As Boolean
    Public Property AvecFactBouclesN10 As Boolean
    Public Property AvecFactBouclesR2 As Boolean
    Public Property AvecFactBouclesR2Elec As Boolean
    Public Property AvecFactBouclesR2Conv As Boolean
    Public Property AvecAbonnementNotifElectronique As Boolean
    Public Property AvecAbonnementCpb As Boolean
    Public Property NombreVeauxCPB As Short
    Public Property AvecFactVeauxCPB As Boolean
    Public Property EstAbonneEstElevageBovin As Boolean
    Public Property EstAbonneSiteNeutreBovin As Boolean
    Public Property EstAbonneFtp As Boolean

    ''' <summary>
    ''' Plain sum: e.g. 40.5 UBE of cows and 12.3 of other bovines give 52.8.
    ''' </summary>
    Public ReadOnly Property UbeTotalBovins As Decimal
      Get
        Return UbeVache + UbeAutreBovins
      End Get
    End Property

    ''' <summary>Part des mouvements notifiés électroniquement (0 à 1) parmi les mouvements électroniques et papier.</summary>
    Public ReadOnly Property TauxMouvementElectronique As Decimal
      Get
        ' Ignored movements are left out. Example: 30 electronic and 10 paper give 30 / 40 = 0.75;
        ' with no movement at all the rate is 0 instead of a division by zero.
        Dim total As Integer = NombreMouvementElectronique + NombreMouvementPapier
        Return If(total = 0, 0D, CDec(NombreMouvementElectronique) / total)
      End Get
    End Property

    ''' <summary>Boucles N98 remboursées : toutes celles commandées quand le remboursement s'applique.</summary>
    Public ReadOnly Property NombreRemboursementN98 As Integer
      Get
        Return If(AvecRemboursementN98, NombreTotalN98, 0)
      End Get
    End Property

    Public ReadOnly Property NombreBouclesN10 As Integer
      Get
        ' CInt widens the first Short, so the sum is done in Integer: 30000 + 30000 gives 60000
        ' without a Short overflow.
        Return CInt(NombreBouclesN10Hdx) + NombreBouclesN10Fdx
      End Get
    End Property

    Public ReadOnly Property NombreBouclesR2Elec As Integer
      Get
        Return CInt(NombreBouclesR2Hdx) + NombreBouclesR2Fdx
      End Get
    End Property

    Public ReadOnly Property NombreBouclesR2 As Integer
      Get
        ' Short plus Integer is computed in Integer, so large counts do not overflow.
        Return NombreBouclesR2Conv + NombreBouclesR2Elec
      End Get
    End Property

    ''' <summary>Boucles de naissance : N98 conventionnelles et N10 électroniques.</summary>
    Public ReadOnly Property NombreBouclesNaissanceBovins As Integer
      Get
        ' Sums in Integer, e.g. 120 N98 and 80 N10 give 200 birth tags.
        Return NombreBouclesN98 + NombreBouclesN10
      End Get
    End Property
#End Region

#Region " Ovins et caprins "
    Public Property AvecForfaitOC As Boolean
    Public Property AvecForfaitElevageGdsOC As Boolean
    Public Property AvecForfaitCvoOC As Boolean
    Public Property AvecNewForfaitCvoOC As Boolean
    Public Property AvecCvoOvinsCaprins As Boolean
    Public Property AvecCvoOvins As Boolean
    Public Property AvecCvoCaprins As Boolean
    Public Property OvinsLaitReproducteurs As Integer
    Public Property OvinsViandeReproducteurs As Integer
    Public Property OvinsLaitNesAnneePassee As Integer
    Public Property OvinsViandeNesAnneePassee As Integer
    Public Property OvinsEngraissesAnneePassee As Integer
    Public Property CaprinsLaitReproducteurs As Integer
    Public Property CaprinsViandeReproducteurs As Integer
    Public Property CaprinsLaitNesAnneePassee As Integer
    Public Property CaprinsViandeNesAnneePassee As Integer
    Public Property CaprinsEngraissesAnneePassee As Integer
    Public Property EstAbonneEstElevageOvin As Boolean
    Public Property EstAbonneSiteNeutreOvin As Boolean
    Public Property AvecDocumentCirculationOC As Boolean
    Public Property NombreDocumentCirculationOC As Integer

    Public ReadOnly Property TotalReproducteurs As Integer
      Get
        ' Counts ovine and caprine reproducers together, milk and meat alike.
        Return OvinsLaitReproducteurs + OvinsViandeReproducteurs + CaprinsLaitReproducteurs + CaprinsViandeReproducteurs
      End Get
    End Property

    Public ReadOnly Property UbeOvinsReproducteurs As Decimal
      Get
        ' Example: 40 milk ewes and 60 meat ewes give 100 × 0.15 = 15.00 UBE.
        Return (OvinsLaitReproducteurs + OvinsViandeReproducteurs) * CoefUbeReproducteur
      End Get
    End Property

    Public ReadOnly Property UbeOvinsEngraissement As Decimal
      Get
        ' Example: 20 lambs fattened last year give 20 × 0.05 = 1.00 UBE.
        Return OvinsEngraissesAnneePassee * CoefUbeEngraissement
      End Get
    End Property

    Public ReadOnly Property UbeTotalOvins As Decimal
      Get
        ' With the examples above, 15.00 + 1.00 = 16.00 UBE.
        Return UbeOvinsReproducteurs + UbeOvinsEngraissement
      End Get
    End Property

    Public ReadOnly Property UbeCaprinsReproducteurs As Decimal
      Get
        ' Same rule as for ovines: 10 milk goats and 10 meat goats give 20 × 0.15 = 3.00 UBE.
        Return (CaprinsLaitReproducteurs + CaprinsViandeReproducteurs) * CoefUbeReproducteur
      End Get
    End Property

    Public ReadOnly Property UbeCaprinsEngraissement As Decimal
      Get
        ' Example: 8 kids fattened last year give 8 × 0.05 = 0.40 UBE.
        Return CaprinsEngraissesAnneePassee * CoefUbeEngraissement
      End Get
    End Property

    Public ReadOnly Property UbeTotalCaprins As Decimal
      Get
        Return UbeCaprinsReproducteurs + UbeCaprinsEngraissement
      End Get
    End Property

    ''' <summary>Montant HT du forfait de CVO du type de cotisation.</summary>
    Public ReadOnly Property MontantCvoForfaitHT As Decimal
      Get
        ' Read from the type, so it throws when the cotisation has no type.
        Return _TypeCotisation.MontantCvoForfaitHT
      End Get
    End Property

    ''' <summary>CVO ovine et caprine HT que donneraient les UBE au tarif des articles de CVO du type.</summary>
    Public ReadOnly Property SimulationCvoOvinCaprinHT As Decimal
      Get
        ' Each type article adds its UBE base times its unit price by code; other codes add
        ' nothing, and two articles with the same code both add. Example: 16.00 ovine UBE and a
        ' CVOO article at 2.50 give 40.00.
        Dim total As Decimal = 0D
        For Each typArt As TypeCotisationArticle In _TypeCotisation.Articles
          Select Case typArt.CodeModeDecompte
            ' CVOO uses total ovine UBE while CIOR and CIOE price the two parts separately; a type
            ' holding all three counts the UBE twice.
            Case "CVOO" : total += UbeTotalOvins * typArt.PrixUnitaireHT
            Case "CIOR" : total += UbeOvinsReproducteurs * typArt.PrixUnitaireHT
            Case "CIOE" : total += UbeOvinsEngraissement * typArt.PrixUnitaireHT
            Case "CVOC" : total += UbeTotalCaprins * typArt.PrixUnitaireHT
            Case "CICR" : total += UbeCaprinsReproducteurs * typArt.PrixUnitaireHT
            Case "CICE" : total += UbeCaprinsEngraissement * typArt.PrixUnitaireHT
          End Select
        Next
        Return total
      End Get
    End Property
#End Region

#Region " Volailles "
    Public Property AvecForfaitElevageVolaille As Boolean
    Public Property AvecCvoVolaille As Boolean
    Public Property AvecCaisseCoupDurVolaille As Boolean
    ''' <summary>Caisses de coup dur, par mille volailles (fractionnaire).</summary>
    Public Property NombreCaisseCoupDurVolaille As Decimal
#End Region

#End Region

  End Class

End Namespace
