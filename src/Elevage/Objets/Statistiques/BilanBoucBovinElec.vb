Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime.Serialization
Imports Lordaren.Elevage.Objets.Arsoe
Imports GallaTor.Data
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports GallaTor.FastSerializer
Imports Lordaren.Facturation.Process.Extractions
Imports System.Collections.ObjectModel

Namespace Elevage.Objets.Statistiques



    ''' <summary>Bilan des boucles électroniques bovines posées dans un cheptel sur une période.</summary>
    <Serializable>
    Public NotInheritable Class BilanBoucBovinElec

        Inherits Cheptel


        Implements ICopyable(Of BilanBoucBovinElec)


#Region "Champs privés"

        ''' <summary>Période du bilan.</summary>
        Private _Periode As Periode

        ''' <summary>Bilan du cheptel indiqué sur la période considérée.</summary>
        Private _Bilan As DecompteBoucles

#End Region

#Region "Constructeurs"

        ''' <summary>Constructeur spécifique à partir des données fournies.</summary>
        ''' <param name="chept">Le cheptel vigueur du bilan.</param>
        ''' <param name="per">La période du bilan.</param>
        ''' <param name="bil">Le décompte des boucles électroniques posées dans l'élevage indiqué sur la période indiquée.</param>
        ''' <exception cref="ArgumentNullException">Au moins un des arguments est nul.</exception>
        Public Sub New(chept As IdentifiantCheptel, per As Periode, bil As DecompteBoucles)

            ' MyBase.New must be the first statement in VB, so the base receives chept before per
            ' and bil are checked.
            MyBase.New(chept)

            ArgumentNullException.ThrowIfNull(per, NameOf(per))
            ArgumentNullException.ThrowIfNull(bil, NameOf(bil))

            ' After this constructor both fields are non-null; the properties below dereference
            ' them without checking.
            _Periode = per
            _Bilan = bil

        End Sub

        ''' <summary>Constructeur de l'entité métier par désérialisation.</summary>
        ''' <param name="info">Données de la sérialisation.</param>
        ''' <param name="context">Contexte de sérialisation.</param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)

            ' Periode and Bilan are restored only by InternalDeserializeOwnedData, not from info.
            MyBase.New(info, context)

        End Sub

#End Region

#Region "Sérialisation"

        ''' <summary>Sérialisation de cette instance de l'entité.</summary>
        ''' <param name="info">Info de la sérialisation.</param>
        ''' <param name="context">Contexte de sérialisation.</param>
        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)

            MyBase.GetObjectData(info, context)

        End Sub

        ''' <summary>Sérialisation des données de l'entité métier elle-même.</summary>
        ''' <param name="writer">Writer de sérialisation.</param>
        ''' <param name="context">Contexte des appels de sérialisation.</param>
        ''' <exception cref="ArgumentNullException">L'argument obligatoire ne peut être nul.</exception>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)

            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

            ' Effectuer le comportement de base.
            MyBase.InternalSerializeOwnedData(writer, context)

            ' Serialiser le contenu de cette classe.
            writer.WriteObject(_Periode)
            ' Written after the base data and in the order Periode then Bilan;
            ' InternalDeserializeOwnedData reads them in the same order.
            writer.WriteObject(_Bilan)

        End Sub

        ''' <summary>Désérialisation des données de cette entité métier.</summary>
        ''' <param name="reader">Reader de désérialisation.</param>
        ''' <param name="context">Contexte des appels de sérialisation.</param>
        ''' <exception cref="ArgumentNullException">L'argument obligatoire ne peut être nul.</exception>
        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)

            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

            MyBase.InternalDeserializeOwnedData(reader, context)

            With reader

                _Periode = CType(.ReadObject, Periode)
                _Bilan = CType(.ReadObject, DecompteBoucles)

            End With

        End Sub

#End Region

#Region "Interface ICopyable(Of BilanBoucBovinElec)"

        ''' <summary>Copier cet objet statistiques.</summary>
        ''' <returns>Copie conforme de cet objet statistiques.</returns>
        Public Shadows Function Copy() As BilanBoucBovinElec Implements ICopyable(Of BilanBoucBovinElec).Copy

            ' CopyCore returns the base type; the cast holds as long as copying keeps the runtime
            ' type.
            Return CType(CopyCore(), BilanBoucBovinElec)

        End Function

#End Region

#Region "Propriétés publiques"

        ''' <summary>Libellé du type de l'entité métier.</summary>
        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Cheptel à facturer en boucles élec. bovine"
            End Get
        End Property

        ''' <summary>Libellé de l'entité métier.</summary>
        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                ' Only the tiers number identifies the bilan, so two bilans of the same cheptel
                ' over different periods show the same identity.
                Return MyBase.FormattedNumeroTiers
            End Get
        End Property

        ''' <summary>Date du premier jour de la période concernée.</summary>
        Public ReadOnly Property DateDebutPeriode As DateTime
            Get
                Return _Periode.PremierJour
            End Get
        End Property

        ''' <summary>Date du dernier jour de la période concernée.</summary>
        Public ReadOnly Property DateFinPeriode As DateTime
            Get
                Return _Periode.DernierJour
            End Get
        End Property

        ''' <summary>Nombre de boucles électroniques N10 HDX posées dans le cheptel.</summary>
        Public ReadOnly Property NombreN10Hdx As Integer
            Get
                Return _Bilan.NombreN10Hdx
            End Get
        End Property

        ''' <summary>Nombre de boucles électroniques N10 FDX posées dans le cheptel.</summary>
        Public ReadOnly Property NombreN10Fdx As Integer
            Get
                Return _Bilan.NombreN10Fdx
            End Get
        End Property

        ''' <summary>Nombre de boucles électroniques R2 HDX posées dans le cheptel.</summary>
        Public ReadOnly Property NombreR2Hdx As Integer
            Get
                Return _Bilan.NombreR2Hdx
            End Get
        End Property

        ''' <summary>Nombre de boucles électroniques R2 FDX posées dans le cheptel.</summary>
        Public ReadOnly Property NombreR2Fdx As Integer
            Get
                Return _Bilan.NombreR2Fdx
            End Get
        End Property

        ''' <summary>Nombre total de N10 posées dans le cheptel.</summary>
        Public ReadOnly Property NombreTotalN10 As Integer
            Get
                ' Sum of both electronic types, for example 3 HDX plus 5 FDX gives 8.
                Return NombreN10Fdx + NombreN10Hdx
            End Get
        End Property

        ''' <summary>Nombre total de R2 posées dans le cheptel.</summary>
        Public ReadOnly Property NombreTotalR2 As Integer
            Get
                Return NombreR2Fdx + NombreR2Hdx
            End Get
        End Property

#End Region

    End Class

    ''' <summary>Classe de collection de <see cref="BilanBoucBovinElec"/>.</summary>
    <Serializable>
    Public NotInheritable Class BilanBoucBovinElecCollection
        Inherits BaseDataEntityCollection(Of BilanBoucBovinElec)

#Region "Cosntructeurs"

        ''' <summary>Constructeur par défaut.</summary>
        Private Sub New()
            ' Private: instances are obtained only through NewInstance or Load.
            MyBase.New()
        End Sub

        ''' <summary>Constructeur de la collection d'entité par désérialisation.</summary>
        ''' <param name="info">Données de la sérialisation.</param>
        ''' <param name="context">Contexte de sérialisation.</param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)

            MyBase.New(info, context)

        End Sub

#End Region

#Region "Sérialisation"

        ''' <summary>Sérialisation de cette collection d'entité.</summary>
        ''' <param name="info">Info de la sérialisation.</param>
        ''' <param name="context">Contexte de sérialisation.</param>
        ''' <exception cref="ArgumentNullException">L'argument obligatoire ne peut être nul.</exception>
        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)

            MyBase.GetObjectData(info, context)

        End Sub

#End Region

#Region "Méthodes Create"

        ''' <summary>Créer une nouvelle collection entité métier.</summary>
        ''' <returns>Collection d'entité métier.</returns>
        Public Shared Function NewInstance() As BilanBoucBovinElecCollection
            Return New BilanBoucBovinElecCollection()
        End Function

        ''' <summary>Créer une nouvelle collection entité métier.</summary>
        ''' <param name="queryResult">Données provenant d'une requête.</param>
        ''' <returns>Collection d'entité métier.</returns>
        ''' <exception cref="ArgumentNullException">L'argument est nul.</exception>
        ''' <exception cref="DuplicateNameException">Au moins une colonne dupliquée dans la requête de lecture.</exception>
        Public Shared Function NewInstance(queryResult As IEnumerable(Of BilanBoucBovinElec)) As BilanBoucBovinElecCollection

            Dim col As BilanBoucBovinElecCollection = BilanBoucBovinElecCollection.NewInstance()
            col.InitializeCollection(queryResult)
            Return col

        End Function

#End Region

#Region "Méthodes d'instanciation"

        ''' <summary>Charger la collection des bilans de boucles électroniques bovines sur une période donnée.</summary>
        ''' <param name="per">La période évaluée.</param>
        ''' <returns>Bilan des boucles électroniques bovines sur cette période.</returns>
        Public Shared Function Load(per As Periode) As BilanBoucBovinElecCollection

            Return InnerLoad(per, Nothing)

        End Function

        ''' <summary>Charger la collection des bilans de boucles électroniques bovines sur une période donnée.</summary>
        ''' <param name="per">La période évaluée.</param>
        ''' <param name="handler">Surveillance de l'avancée du processus</param>
        ''' <returns>Bilan des boucles électroniques bovines sur cette période.</returns>
        Public Shared Function Load(per As Periode, handler As EventHandler(Of DataProcessingEventArgs)) As BilanBoucBovinElecCollection

            Return InnerLoad(per, handler)

        End Function

        ''' <summary>Charger la collection des bilans de boucles électroniques bovines sur une période donnée.</summary>
        ''' <param name="per">La période évaluée.</param>
        ''' <param name="handler">Surveillance de l'avancée du processus</param>
        ''' <returns>Bilan des boucles électroniques bovines sur cette période.</returns>
        ''' <exception cref="ArgumentNullException">A défaut de période.</exception>
        Private Shared Function InnerLoad(per As Periode, handler As EventHandler(Of DataProcessingEventArgs)) As BilanBoucBovinElecCollection

            ArgumentNullException.ThrowIfNull(per, NameOf(per))

            Dim result As BilanBoucBovinElecCollection = BilanBoucBovinElecCollection.NewInstance()

            ' DateOnly.FromDateTime drops the time of day from both bounds of the period.
            Dim debut As DateOnly = DateOnly.FromDateTime(per.PremierJour)
            Dim fin As DateOnly = DateOnly.FromDateTime(per.DernierJour)

            ' Keyed on the cheptel number alone. The country code is dropped here, and each bilan
            ' is rebuilt with "FR" below, so cheptels with the same number in different countries
            ' would be merged.
            Dim cheptels As New Dictionary(Of String, DecompteBoucles)()

            ' Cumuler les boucles posées par cheptel.
            For Each bbe As BilanBoucleBovin In BilanBoucleBovinCollection.LoadBilanElec(debut, fin, Nothing)

                Dim idCheptel As String = bbe.NumeroCheptel.Numero

                ' The entry is created before the electronic type is checked, so a cheptel whose
                ' rows match neither HDX nor FDX still appears in the result.
                If Not cheptels.ContainsKey(idCheptel) Then
                    cheptels.Add(idCheptel, New DecompteBoucles())
                End If

                ' Loop type "4" counts as N10; every other loop type counts as R2.
                If bbe.TypeBoucle = "4" Then
                    ' Electronic types other than HDX and FDX add to no counter.
                    If bbe.TypeElectronique = "HDX" Then
                        cheptels(idCheptel).NombreN10Hdx += bbe.NombreBoucles
                    End If
                    If bbe.TypeElectronique = "FDX" Then
                        cheptels(idCheptel).NombreN10Fdx += bbe.NombreBoucles
                    End If
                Else
                    If bbe.TypeElectronique = "HDX" Then
                        cheptels(idCheptel).NombreR2Hdx += bbe.NombreBoucles
                    End If
                    If bbe.TypeElectronique = "FDX" Then
                        cheptels(idCheptel).NombreR2Fdx += bbe.NombreBoucles
                    End If
                End If

            Next

            Dim items As Integer = 0

            ' One identifier ties the Begin, Loading and End events of this load together.
            Dim uid As Guid = Guid.NewGuid
            If handler IsNot Nothing Then
                ' Announced after aggregation, so the total is the number of cheptels, not the
                ' number of source rows.
                handler.Invoke(result, New DataProcessingEventArgs(DataProcessingEventType.BeginLoad, New BeginLoadDataEventArgs(cheptels.Count, uid)))
            End If

            ' Results follow dictionary enumeration order, which is not guaranteed to match the
            ' order of the source rows.
            For Each cumul As KeyValuePair(Of String, DecompteBoucles) In cheptels

                ' Créer le bilan de chaque cheptel.
                Dim bilan As New BilanBoucBovinElec(New IdentifiantCheptel("FR", cumul.Key), per, cumul.Value)
                result.Add(bilan)
                items += 1

                If handler IsNot Nothing Then
                    ' Reports progress as items out of the total, for example 3 of 10 after the
                    ' third cheptel.
                    handler.Invoke(result, New DataProcessingEventArgs(DataProcessingEventType.LoadingData, New DataLoadingEventArgs(items, cheptels.Count, uid)))
                End If

            Next

            If handler IsNot Nothing Then
                ' Sent even when nothing was found; then BeginLoad announced 0 and no LoadingData
                ' event was sent.
                handler.Invoke(result, New DataProcessingEventArgs(DataProcessingEventType.EndLoad, New EndLoadDataEventArgs(uid)))
            End If

            Return result

        End Function

#End Region

    End Class


End Namespace
