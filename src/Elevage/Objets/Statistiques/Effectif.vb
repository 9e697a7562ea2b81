Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GallaTor.Core.SerializationHelpers
Imports GallaTor.Data.SqlServer
Imports GallaTor.Extensions
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.GestionCheptel
Imports Lordaren.Elevage.Objets.References
Imports Lordaren.InterServices.Objets
Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Statistiques
    <Serializable()> _
    Public NotInheritable Class Effectif
        Inherits NewEdeUpdatableDataEntity
        Implements GallaTor.Objets.Core.ICopyable(Of Effectif)
        Implements GallaTor.UI.Core.ITiersInformation

        ' Variables membres
        Private _Cheptel As Cheptel
        Private _NumeroCheptel As IdentifiantTiers
        Private _DtEffectif As DateOnly
        Private _DtExtraction As Date
        Private _DtMajFichierSource As DateOnly
        Private _CdModeExtraction As String
        Private _ModeExtraction As ModeExtractionEffectif

        ' Relations
        Private _Loaded_Bovins As Boolean
        Private _Bovins As EffectifDetailBovinCollection
        Private _Loaded_AdhesionsCfg As Boolean
        Private _AdhesionsCfg As AdhesionCfgCollection

        Private _ColCategorieTout As EffectifDetailCategorieCollection
        Private _ColCategoriePensionUniquement As EffectifDetailCategorieCollection

        Private _CalculRunning As Boolean

        Public Sub New()
            MyBase.New()
            _ColCategorieTout = EffectifDetailCategorieCollection.NewInstance()
            _ColCategoriePensionUniquement = EffectifDetailCategorieCollection.NewInstance()
        End Sub

        Private Sub New(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)

        End Sub

        ''' <summary>
        ''' The write order must match InternalDeserializeOwnedData field by field. Adding, removing
        ''' or reordering a field on one side only corrupts every later read.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(writer)
            MyBase.InternalSerializeOwnedData(writer, context)

            writer.WriteObject(_Cheptel)
            writer.WriteObject(_NumeroCheptel)
            writer.WriteOptimized(_DtEffectif)
            writer.WriteOptimized(_DtExtraction)
            writer.WriteOptimized(_DtMajFichierSource)
            writer.WriteOptimized(_CdModeExtraction)
            writer.WriteObject(_ModeExtraction)

            ' The loaded flags travel with the collections, so a deserialized copy does not go
            ' back to the database for relations it already holds.
            writer.Write(_Loaded_Bovins)
            writer.WriteObject(_Bovins)

            writer.Write(_Loaded_AdhesionsCfg)
            writer.WriteObject(_AdhesionsCfg)


            writer.WriteObject(_ColCategorieTout)
            writer.WriteObject(_ColCategoriePensionUniquement)

            writer.Write(_CalculRunning)
        End Sub

        ''' <summary>
        ''' Reads fields in exactly the order InternalSerializeOwnedData writes them.
        ''' </summary>
        Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As SerializationReader, ByVal context As Object)
            ArgumentNullException.ThrowIfNull(reader)
            MyBase.InternalDeserializeOwnedData(reader, context)

            With reader
                _Cheptel = DirectCast(.ReadObject(), Cheptel)
                _NumeroCheptel = DirectCast(.ReadObject(), IdentifiantTiers)
                _DtEffectif = .ReadOptimizedDateOnly()
                _DtExtraction = .ReadOptimizedDateTime()
                _DtMajFichierSource = .ReadOptimizedDateOnly()
                _CdModeExtraction = .ReadOptimizedString()
                _ModeExtraction = DirectCast(.ReadObject(), ModeExtractionEffectif)


                _Loaded_Bovins = .ReadBoolean()
                _Bovins = DirectCast(.ReadObject(), EffectifDetailBovinCollection)

                _Loaded_AdhesionsCfg = .ReadBoolean()
                _AdhesionsCfg = DirectCast(.ReadObject(), AdhesionCfgCollection)


                _ColCategorieTout = DirectCast(.ReadObject(), EffectifDetailCategorieCollection)
                _ColCategoriePensionUniquement = DirectCast(.ReadObject(), EffectifDetailCategorieCollection)

                _CalculRunning = .ReadBoolean()

            End With
        End Sub

        Public Overloads Function Copy() As Effectif Implements ICopyable(Of Effectif).Copy
            Return DirectCast(CopyCore(), Effectif)
        End Function

        Public ReadOnly Property DenominationTiers() As String Implements ITiersInformation.DenominationTiers
            Get
                If Me.Cheptel IsNot Nothing Then
                    Return Me.Cheptel.DenominationTiers
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property DenominationCourteTiers() As String Implements ITiersInformation.DenominationCourteTiers
            Get
                If Me.Cheptel IsNot Nothing Then
                    Return Me.Cheptel.DenominationCourteTiers
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property CommuneTiers() As String Implements ITiersInformation.CommuneTiers
            Get
                If Me.Cheptel IsNot Nothing Then
                    Return Me.Cheptel.Commune
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property IdentifiantTiers() As String Implements ITiersInformation.IdentifiantTiers
            Get
                Return _NumeroCheptel.Numero
            End Get
        End Property


        Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
            Get
                Return ReadData(Me.IdEffectif)
            End Get
        End Property

        Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
            ArgumentNullException.ThrowIfNull(dRow)
            MyBase.SetObjectDatabasePrimaryKeyValue(CType(dRow("IDEffectif"), Int32))

            ' The number read from the row is always treated as a French herd number.
            _NumeroCheptel = New IdentifiantCheptel("FR", dRow("NumCheptel").ToString)
            _Cheptel = Cheptel.Load(New IdentifiantCheptel(_NumeroCheptel))

            _DtEffectif = DateOnlyHelper.FromDB(dRow, "DtEffectif")
            _DtMajFichierSource = DateOnlyHelper.FromDB(dRow, "DtMajFichierSource")
            _DtExtraction = CType(dRow("DtExtraction"), DateTime)
            _ModeExtraction = ModeExtractionEffectif.Load(dRow("CdModeExtraction").ToString)
            ' An unknown code leaves _CdModeExtraction unchanged, and _ModeExtraction stays
            ' Nothing.
            If _ModeExtraction IsNot Nothing Then _CdModeExtraction = _ModeExtraction.IdModeExtraction

            ' Relations are reloaded lazily on next access, so data from a previous row is never
            ' reused.
            _Loaded_Bovins = False
            _Loaded_AdhesionsCfg = False

            Me.FillCategorieCollections()

        End Sub


        Protected Overrides Function DependanceUpdateAfterAdding() As Boolean
            ' Details can only be saved once the header has its key, so each one is stamped with
            ' the new IdEffectif here. Details that were added and then deleted before any save
            ' are skipped. The first failed save aborts the whole operation.
            For Each det As EffectifDetailBovin In Bovins
                If det.DataState <> DataState.DeletedNotPersistent Then
                    det.CodeEffectif = Me.IdEffectif
                    If Not det.SaveToDatabase() Then
                        Return False
                    End If
                End If
            Next

            Return MyBase.DependanceUpdateAfterAdding()
        End Function

        Protected Overrides Function DependanceUpdateBeforeModifying() As Boolean
            ' Checks _Loaded_Bovins first, so an unchanged entity does not trigger a database load
            ' just to be saved.
            If _Loaded_Bovins AndAlso Bovins IsNot Nothing AndAlso Bovins.IsDirty AndAlso Not Bovins.SaveToDatabase() Then
                Return False
            End If

            Return MyBase.DependanceUpdateBeforeModifying()
        End Function

        Protected Overrides Function DependanceUpdateBeforeDeleting() As Boolean
            ' Reading Bovins here loads the details if needed, so deletions marked by Delete are
            ' saved before the header row goes.
            If Bovins IsNot Nothing AndAlso Bovins.IsDirty AndAlso Not Bovins.SaveToDatabase() Then
                Return False
            End If

            Return MyBase.DependanceUpdateBeforeDeleting()
        End Function


        ''' <summary>
        ''' Stops at the first missing field, so the user sees only one warning at a time.
        ''' </summary>
        Protected Overrides Sub OnValidating(ByVal e As GallaTor.Objets.Core.ValidatingEventArgs)
            ArgumentNullException.ThrowIfNull(e)
            MyBase.OnValidating(e)

            ' V�rifier tous les champs NOT NULL
            If _Cheptel Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un cheptel doit �tre d�fini pour ce calcul d'effectif !")
                e.Validated = False
                Return
            End If

            ' Nothing here is the default DateOnly, meaning no date was entered.
            If _DtEffectif = Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Une date d'effectif doit �tre d�finie pour ce calcul d'effectif !")
                e.Validated = False
                Return
            End If

            If _ModeExtraction Is Nothing Then
                UserMessage.MessageWarning(WarnTitleSaisieIncomplete, "Un mode de calcul doit �tre d�fini pour ce calcul d'effectif !")
                e.Validated = False
            End If
        End Sub


        Public Overrides Function Delete() As Boolean
            'first delete detail bovin
            Me.Bovins.DeleteAll()
            Return MyBase.Delete
        End Function

        Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
            Get
                Return IdEffectif.ToNumberInvariantString
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier() As String
            Get
                Return "Effectif calcul�"
            End Get
        End Property


        Public ReadOnly Property IdEffectif() As Int32
            Get
                Return CType(MyBase.DatabasePrimaryKeyValue, Int32)
            End Get
        End Property

        Public ReadOnly Property Cheptel() As Cheptel
            Get
                Return _Cheptel
            End Get
        End Property

        Public Property NumeroCheptel() As IdentifiantTiers
            Get
                Return _NumeroCheptel
            End Get
            Set(ByVal value As IdentifiantTiers)
                ' The stored number is taken from the loaded herd, not from the value passed in.
                ' An unknown number leaves both the herd and the number as Nothing.
                If Not Object.Equals(_NumeroCheptel, value) Then
                    OnPropertyChanging("Cheptel", "CheptelNomEleveur")
                    _Cheptel = Cheptel.Load(New IdentifiantCheptel(value))
                    _NumeroCheptel = If(_Cheptel Is Nothing, Nothing, _Cheptel.NumeroCheptel)
                    OnPropertyChanged("Cheptel", "CheptelNomEleveur")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only the first membership of the herd is shown. No membership gives an empty string.
        ''' </summary>
        Public ReadOnly Property NumeroCfgFormatted() As String
            Get
                If AdhesionsCfg Is Nothing Then
                    Return String.Empty
                ElseIf AdhesionsCfg.Count <> 0 Then
                    Return AdhesionsCfg.Item(0).NumeroCfgFormatted
                Else
                    Return String.Empty
                End If
            End Get
        End Property


        Public ReadOnly Property ComptableFormatted() As String
            Get
                If AdhesionsCfg Is Nothing Then
                    Return String.Empty
                ElseIf AdhesionsCfg.Count <> 0 Then
                    Return AdhesionsCfg.Item(0).ComptableFormatted
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property CheptelNomEleveur() As String
            Get
                If _Cheptel IsNot Nothing Then
                    Return _Cheptel.Denomination
                Else
                    ' Pas de client, cha�ne vide. Ne devrait pas arriver.
                    Return String.Empty
                End If
            End Get
        End Property

        Public Property DateEffectif() As DateOnly
            Get
                Return _DtEffectif
            End Get
            Set(ByVal value As DateOnly)
                If Not Object.Equals(_DtEffectif, value) Then
                    OnPropertyChanging("DateEffectif")
                    _DtEffectif = value
                    OnPropertyChanged("DateEffectif")
                End If
            End Set
        End Property

        Public Property DateExtraction() As Date
            Get
                Return _DtExtraction
            End Get
            Set(ByVal value As Date)
                If Not Object.Equals(_DtExtraction, value) Then
                    OnPropertyChanging("DateExtraction")
                    _DtExtraction = value
                    OnPropertyChanged("DateExtraction")
                End If
            End Set
        End Property

        Public Property DateMajFichierSource() As DateOnly
            Get
                Return _DtMajFichierSource
            End Get
            Set(ByVal value As DateOnly)
                If Not Object.Equals(_DtMajFichierSource, value) Then
                    OnPropertyChanging("DateMajFichierSource")
                    _DtMajFichierSource = value
                    OnPropertyChanged("DateMajFichierSource")
                End If
            End Set
        End Property

        Public ReadOnly Property LibelleDateExtraction() As String
            Get
                ' Both the default date and the 1950 value written by Calculate mean no extraction
                ' has been done.
                If _DtExtraction = Nothing Or _DtExtraction = #1/1/1950# Then
                    Return String.Empty
                Else
                    Return _DtExtraction.ToShortDateString & " " & _DtExtraction.ToLongTimeString
                End If
            End Get
        End Property

        Public ReadOnly Property LibelleDateMajFichierSource() As String
            Get
                If _DtMajFichierSource = Nothing Or _DtMajFichierSource = New DateOnly(1950, 1, 1) Then
                    Return String.Empty
                Else
                    Return _DtMajFichierSource.ToShortDateString()
                End If
            End Get
        End Property


        Public Property ModeExtraction() As ModeExtractionEffectif
            Get
                Return _ModeExtraction
            End Get
            Set(ByVal value As ModeExtractionEffectif)
                If Not Object.Equals(_ModeExtraction, value) Then
                    OnPropertyChanging("ModeExtraction", "CodeModeExtraction", "ModeExtractionLibelle")
                    _ModeExtraction = value
                    ' Keeps the code and the mode object in step. Nothing gives an empty code.
                    _CdModeExtraction = If(_ModeExtraction Is Nothing, String.Empty, _ModeExtraction.IdModeExtraction)
                    OnPropertyChanged("ModeExtraction", "CodeModeExtraction", "ModeExtractionLibelle")
                End If
            End Set
        End Property


        Public Property CodeModeExtraction() As String
            Get
                Return _CdModeExtraction
            End Get
            Set(ByVal value As String)
                ' Setting a code reloads the mode. An unknown code clears both the mode and the
                ' code, and the stored code is the loaded IdModeExtraction.
                If Not Object.Equals(_CdModeExtraction, value) Then
                    OnPropertyChanging("CodeModeExtraction", "ModeExtraction", "ModeExtractionLibelle")
                    _ModeExtraction = ModeExtractionEffectif.Load(value)
                    _CdModeExtraction = If(_ModeExtraction Is Nothing, String.Empty, _ModeExtraction.IdModeExtraction)
                    OnPropertyChanged("CodeModeExtraction", "ModeExtraction", "ModeExtractionLibelle")
                End If
            End Set
        End Property

        ''' <summary>
        ''' The numeros cfg
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property AdhesionsCfg() As AdhesionCfgCollection
            Get
                Call LoadAdhesionsCfg()
                Return _AdhesionsCfg
            End Get
        End Property

        Public ReadOnly Property ModeExtractionLibelle() As String
            Get
                If _ModeExtraction IsNot Nothing Then
                    Return _ModeExtraction.LibelleModeExtraction
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property Bovins() As EffectifDetailBovinCollection
            Get
                Call LoadRelatedBovins()
                Return _Bovins
            End Get
        End Property

        Public ReadOnly Property NombreBovins() As Integer
            Get
                Return Bovins.Count
            End Get
        End Property

        Public ReadOnly Property NombreBovinsLibelle() As String
            Get
                ' Empty until a first extraction date is set. The 1950 value is not Nothing, so
                ' the count is shown for it.
                If _DtExtraction = Nothing Then
                    Return String.Empty
                Else
                    If _CalculRunning Then
                        Return "Calc..."
                    Else
                        Return NombreBovins.ToNumberInvariantString
                    End If

                End If
            End Get
        End Property


        Public ReadOnly Property DecompteTout() As EffectifDetailCategorieCollection
            Get
                Return _ColCategorieTout
            End Get
        End Property

        Public ReadOnly Property DecomptePensionUniquement() As EffectifDetailCategorieCollection
            Get
                Return _ColCategoriePensionUniquement
            End Get
        End Property


        Public ReadOnly Property HasPension() As Boolean
            Get
                Return _ColCategoriePensionUniquement.Count > 0
            End Get
        End Property

        ''' <summary>
        ''' The handler is removed from the old collection before the swap. Otherwise the stale list
        ''' would keep raising changes and the handler would pile up on reload.
        ''' </summary>
        Private Sub LoadRelatedBovins()
            If Not _Loaded_Bovins Then
                If _Bovins IsNot Nothing Then
                    RemoveHandler _Bovins.ListChanged, AddressOf Me.HandleSubCollectionsListChanged
                End If
                Me._Bovins = EffectifDetailBovinCollection.Load(Me)
                ' After a load Bovins is never Nothing. A missing result becomes an empty
                ' collection.
                If Me._Bovins Is Nothing Then Me._Bovins = EffectifDetailBovinCollection.NewInstance()
                AddHandler Me._Bovins.ListChanged, AddressOf Me.HandleSubCollectionsListChanged
                Me._Loaded_Bovins = True
            End If

        End Sub


        Private Sub LoadAdhesionsCfg()

            ' Without a herd nothing is loaded and the flag stays False, so the load is retried
            ' once a herd is set. Until then AdhesionsCfg returns Nothing.
            If Me.Cheptel IsNot Nothing AndAlso Not Me._Loaded_AdhesionsCfg Then
                ' Deja charge ?
                Me._AdhesionsCfg = AdhesionCfgCollection.Load(Me.Cheptel)
                Me._Loaded_AdhesionsCfg = True
            End If


        End Sub

        Public Sub Calculate()
            'List les categories presentes dans cet effectif

            If Not Me.Validate() Then
                UserMessage.MessageCritical("Calcul de l'effectif par categorie", "Le calcul n'est pas possible pour cet �l�ment car il manque des informations !")
                Exit Sub
            End If

            ' While this flag is set, NombreBovinsLibelle shows "Calc..." instead of a count.
            _CalculRunning = True
            Me.OnPropertyChanging("NombreBovins")

            ' Everything from the header save to the final save belongs to one transaction, so a
            ' failure leaves the previous result intact.
            Call Me.BeginTransaction()
            If Me.DataState = DataState.NewNotPersistent Then 'on sauvegarde les infos de l'effectif
                'RG08'
                _DtExtraction = #1/1/1950#
                _DtMajFichierSource = New DateOnly(1950, 1, 1)

                ' The row has to exist before the details are built, because each detail takes
                ' IdEffectif as its CodeEffectif.
                If Not Me.SaveToDatabase() Then
                    GoTo Undo
                Else
                    Me.Reload()
                End If
            End If


            ' Supprimer les bovins de cet effectif
            If Me.Bovins IsNot Nothing Then
                Me.Bovins.DeleteAll()
                If Not Me.SaveToDatabase() Then
                    GoTo Undo
                End If
                ' Forces the next access to Bovins to reread from the database, so the list built
                ' below starts from the emptied state.
                Me._Loaded_Bovins = False
            End If

            Dim tout As Integer = 0
            ' Lancer la ou les queries, ajouter a la collection des bovins

            'Calcul de la  repartition dans les categories
            'Detail : Ajoute � l�'effectif calcul� tout les bovins pr�sents ET les sorties dites propres entre le d�but et la date d�demand�e
            For Each cat As CategorieEffectif In CategorieEffectifCollection.Load(_ModeExtraction)
                Dim mouvements As Lordaren.Elevage.Objets.Arsoe.MvtCollection
                mouvements = Lordaren.Elevage.Objets.Arsoe.MvtCollection.LoadFromCheptelGroupeAge(_Cheptel, _DtEffectif, cat.TypeProduction, cat.Sexe, cat.TypeBovin, cat.LimiteAgeDebut, cat.LimiteAgeFin)
                If mouvements IsNot Nothing AndAlso mouvements.Count > 0 Then
                    For Each bov As Lordaren.Elevage.Objets.Arsoe.Mvt In mouvements
                        Dim Effbovin As New EffectifDetailBovin
                        Effbovin.CodeEffectif = Me.IdEffectif
                        Effbovin.NumeroBovin = bov.NumeroBovin
                        Effbovin.CauseEntree = bov.CauseEntree.Code
                        Effbovin.CodeCategorie = cat.IdCategorie
                        tout = tout + 1
                        Me.Bovins.Add(Effbovin)
                    Next
                End If
            Next

            'on verifie la coherence avec le calcul global , il doit ya avoir le meme nombre de bovins
            Dim toutesCategories As MvtCollection
            ' on doit obtenir le nombre de bovin au total present avant la date de calcul, ainsi que le nombre de bovin a la date de sortie sans compteSortiePresente
            toutesCategories = MvtCollection.LoadFromCheptel(_Cheptel, _DtEffectif)
            If toutesCategories Is Nothing Then toutesCategories = MvtCollection.NewInstance
            ' Both counts must match exactly. If a bovine fits two categories it is counted twice,
            ' and if it fits none it is missed. For example, 40 + 25 = 65 found through the
            ' categories against 66 present gives a warning. Execution then falls through to Undo
            ' and the whole calculation is rolled back.
            If tout <> toutesCategories.Count Then
                UserMessage.MessageCritical("Calcul de l'effectif par categorie", "Pour le cheptel {2}, le calcul effectu� (Total : {0}) est incoh�rent avec le nombre de bovins totaux pr�sents au {3} (Total : {1}) !", tout, toutesCategories.Count, _Cheptel.FormattedNumeroTiers, _DtEffectif.ToShortDateString)
            Else
                ' Dates are stamped only when the counts agree, so a stored extraction date always
                ' belongs to a consistent result.
                Me._DtMajFichierSource = Lordaren.Elevage.Objets.Arsoe.Mvt.DateChargementFichier
                Me._DtExtraction = DateTime.Now
                Me.OnPropertyChanged("NombreBovins")

                If Me.SaveToDatabase() Then
                    Call Me.CommitTransaction()
                    GoTo Exit_Sub
                Else
                    GoTo Undo
                End If
            End If

' Reached on any failed save and on a count mismatch, so no partial list of bovins is kept.
Undo:
            Call Me.RollbackTransaction()

' Runs on both paths. Reload and regrouping make the categories match what is now in the database,
' and the "Calc..." label is cleared.
Exit_Sub:
            Me.Reload()
            Me.FillCategorieCollections()

            _CalculRunning = False

        End Sub

        ''' <summary>
        ''' Refreshes the bovine data of every detail, both in the flat list and in the two category
        ''' groupings.
        ''' </summary>
        Public Sub ForceLoadBovinsFromDatabase()

            For Each effBov As EffectifDetailBovin In Bovins
                effBov.ForceLoadBovinFromDatabase()
            Next

            For Each effCat As EffectifDetailCategorie In _ColCategorieTout
                effCat.ForceLoadBovinsFromDatabase()
            Next

            For Each effCat As EffectifDetailCategorie In _ColCategoriePensionUniquement
                effCat.ForceLoadBovinsFromDatabase()
            Next


        End Sub

        ''' <summary>
        ''' Rebuilds both groupings from scratch. Reading Bovins here triggers its lazy load.
        ''' </summary>
        Private Sub FillCategorieCollections()
            _ColCategorieTout = EffectifDetailCategorieCollection.NewInstance()
            _ColCategoriePensionUniquement = EffectifDetailCategorieCollection.NewInstance()

            Dim lastCat As EffectifDetailCategorie = Nothing
            Dim lastCatPension As EffectifDetailCategorie = Nothing


            ' Sorting by CodeCategorie keeps each category's bovins next to each other, so a new
            ' group starts only when the code changes. For example, codes 3, 1, 3 become 1, 3, 3,
            ' which gives two groups and not three.
            For Each effBovin As EffectifDetailBovin In Bovins.Select(Function(bov) bov).OrderBy(Function(bov) bov.CodeCategorie)

                ' la categorie existe t elle ?
                If lastCat Is Nothing OrElse lastCat.CodeCategorie <> effBovin.CodeCategorie Then
                    lastCat = _ColCategorieTout.AddNew
                End If

                'ajoute le bovin a la categorie de l'effectif
                lastCat.AddBovin(effBovin)

                'ajoute le bovin a la categorie de pension uniquement 
                If effBovin.CauseEntree = "P" Then
                    ' la categorie existe t elle ?
                    If lastCatPension Is Nothing OrElse lastCatPension.CodeCategorie <> effBovin.CodeCategorie Then
                        lastCatPension = _ColCategoriePensionUniquement.AddNew
                    End If

                    'ajoute le bovin a la categorie de l'effectif
                    lastCatPension.AddBovin(effBovin)
                End If

            Next

        End Sub

        Private Sub HandleSubCollectionsListChanged(ByVal sender As Object, ByVal e As ListChangedEventArgs)
            If sender Is _Bovins Then
                ' Changes made during synchronization keep the current data state, so they do not
                ' mark the entity as modified.
                If NewEdeUpdatableDataEntity.GetElementIsProcessingMajSync(e) Then
                    MyBase.OnPropertyChangedWithKeepDatastate("Bovins")
                Else
                    MyBase.OnPropertyChanged("Bovins")
                End If
            End If
        End Sub


#Region "Data access methods"
        ''' <summary>
        ''' Also used by ReloadDataRow to refresh this entity from its primary key.
        ''' </summary>
        Private Shared Function ReadData(ByVal idEffectif As Int32) As DataRow
            Dim worker As SqlServerWorker = NewEdeDataWorker.NewInstance()
            Return worker.GetDataRow(CommandType.StoredProcedure, "stats.sp_get_EFF_PAR_CATEGORIE_Id", New SqlParameter("@IdEffectif", idEffectif))
        End Function

        ''' <summary>
        ''' Returns Nothing when no row has this id.
        ''' </summary>
        Public Shared Function Load(ByVal idEffectif As Int32) As Effectif
            Dim data As DataRow = ReadData(idEffectif)
            If data IsNot Nothing Then
                Return New Effectif(data, 1)
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function Load(ByVal chept As Cheptel, ByVal dtEffectif As DateOnly, ByVal mode As String) As Effectif
            ArgumentNullException.ThrowIfNull(chept)
            Return Load(chept.NumeroCheptel, dtEffectif, mode)
        End Function

        ''' <summary>
        ''' Looks up a result by herd, date and extraction mode. Returns Nothing when none has been
        ''' stored.
        ''' </summary>
        Public Shared Function Load(ByVal numeroCheptel As IdentifiantCheptel, ByVal dtEffectif As DateOnly, ByVal mode As String) As Effectif
            ArgumentNullException.ThrowIfNull(numeroCheptel)
            Dim worker As SqlServerWorker = NewEdeDataWorker.NewInstance()
            Dim data As DataRow = worker.GetDataRow(CommandType.StoredProcedure, "stats.sp_get_EFF_PAR_CATEGORIE_CheptelDateMode", New SqlParameter("@NumCheptel", numeroCheptel.Numero), New SqlParameter("@DtEffectif", dtEffectif), New SqlParameter("@CdModeExtraction", mode))
            If data IsNot Nothing Then
                Return New Effectif(data, 1)
            Else
                Return Nothing
            End If
        End Function

#End Region

    End Class
End Namespace
