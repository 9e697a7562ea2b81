' Loads collections of ComplementCheptel records through stored procedures, selected by herd
' number, by the OnlyActif flag over all rows, or by a complement type and a search date. Each
' public Load overload checks its argument and forwards to one of three private loaders, passing
' Nothing when no handler is given. Each loader creates an empty collection, connects the
' processing events of the collection, the data worker and the handler, reads a DataTable, fills
' the collection from it, then disconnects the events. When the read returns no table, the result
' is Nothing rather than an empty collection, so callers must test for Nothing.
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.InterServices.Objets
Imports Microsoft.Data.SqlClient
Imports System.Runtime

Namespace Elevage.Objets.GestionCheptel

    ''' <summary>
    ''' Sealed and with private constructors, so instances come only from the NewInstance factories
    ''' and the Load methods below.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ComplementCheptelCollection
        Inherits NewBaseEdeLordarenUpdatableDataEntityCollection(Of ComplementCheptel)

#Region "Constructeurs"

        ''' <summary>Constructeur privé par défaut.</summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>Constructeur privé de désérialisation.</summary>
        ''' <param name="info">Informations sérialisées.</param>
        ''' <param name="context">Contexte de la désérialisation.</param>
        Private Sub New(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
            ' Adds no fields of its own, so the base class restores all of the deserialized state.
            MyBase.New(info, context)
        End Sub

#End Region

#Region "Gestion de la sérialisation"

        ''' <summary>Point d'entrée pour la sérialisation.</summary>
        ''' <param name="info">Informations sérialisées.</param>
        ''' <param name="context">Contexte de la sérialisation.</param>
        ''' <remarks>NOTE : Implémenté pour respecter les recommandations du FxCop.</remarks>
        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As Runtime.Serialization.SerializationInfo, ByVal context As Runtime.Serialization.StreamingContext)
            ' Defers entirely to the base, since the collection keeps no extra state beyond its
            ' items.
            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region "Méthodes statiques de création d'une collection"

        ''' <summary>
        ''' Shadows the base factory so that callers get the concrete collection type without a
        ''' cast.
        ''' </summary>
        Public Shared Shadows Function NewInstance() As ComplementCheptelCollection

            Return New ComplementCheptelCollection()

        End Function

        ''' <summary>
        ''' Builds a collection from an existing sequence, such as a LINQ query over already loaded
        ''' items, without any database access.
        ''' </summary>
        Public Shared Shadows Function NewInstance(ByVal queryResult As IEnumerable(Of ComplementCheptel)) As ComplementCheptelCollection

            Dim col As ComplementCheptelCollection

            col = ComplementCheptelCollection.NewInstance()
            ' The items of queryResult are passed to the base initializer of the new, empty
            ' collection.
            col.InitializeCollection(queryResult)

            Return col

        End Function

#End Region

#Region "Méthodes statiques de chargement d'une collection"

        ''' <summary>
        ''' The overloads without a handler pass Nothing, so no progress events reach the caller.
        ''' </summary>
        Public Overloads Shared Function Load(chept As Cheptel) As ComplementCheptelCollection

            If chept Is Nothing Then Throw New ArgumentNullException(NameOf(chept))

            ' Only the herd number of the Cheptel is used for the query; the rest of the object
            ' plays no part.
            Return ComplementCheptelCollection.LoadCheptel(chept.NumeroCheptel, Nothing)

        End Function

        Public Overloads Shared Function Load(chept As Cheptel, handler As EventHandler(Of DataProcessingEventArgs)) As ComplementCheptelCollection

            If chept Is Nothing Then Throw New ArgumentNullException(NameOf(chept))

            Return ComplementCheptelCollection.LoadCheptel(chept.NumeroCheptel, handler)

        End Function

        Public Overloads Shared Function Load(numeroCheptel As IdentifiantCheptel) As ComplementCheptelCollection

            If numeroCheptel Is Nothing Then Throw New ArgumentNullException(NameOf(numeroCheptel))

            Return ComplementCheptelCollection.LoadCheptel(numeroCheptel, Nothing)

        End Function

        Public Overloads Shared Function Load(numeroCheptel As IdentifiantCheptel, handler As EventHandler(Of DataProcessingEventArgs)) As ComplementCheptelCollection

            If numeroCheptel Is Nothing Then Throw New ArgumentNullException(NameOf(numeroCheptel))

            Return ComplementCheptelCollection.LoadCheptel(numeroCheptel, handler)

        End Function

        ''' <summary>
        ''' No argument check is needed here, because a Boolean always has a value.
        ''' </summary>
        Public Overloads Shared Function Load(bOnlyActif As Boolean) As ComplementCheptelCollection

            Return ComplementCheptelCollection.LoadAll(bOnlyActif, Nothing)

        End Function

        Public Overloads Shared Function Load(bOnlyActif As Boolean, handler As EventHandler(Of DataProcessingEventArgs)) As ComplementCheptelCollection

            Return ComplementCheptelCollection.LoadAll(bOnlyActif, handler)

        End Function

        ''' <summary>
        ''' dtRech is a DateOnly value, so it is not checked for Nothing and is sent to the
        ''' procedure as given.
        ''' </summary>
        Public Overloads Shared Function Load(typCompl As TypeComplementCheptel, dtRech As DateOnly) As ComplementCheptelCollection

            If typCompl Is Nothing Then Throw New ArgumentNullException(NameOf(typCompl))

            Return ComplementCheptelCollection.LoadTypeDate(typCompl, dtRech, Nothing)

        End Function

        Public Overloads Shared Function Load(typCompl As TypeComplementCheptel, dtRech As DateOnly, handler As EventHandler(Of DataProcessingEventArgs)) As ComplementCheptelCollection

            If typCompl Is Nothing Then Throw New ArgumentNullException(NameOf(typCompl))

            Return ComplementCheptelCollection.LoadTypeDate(typCompl, dtRech, handler)

        End Function

        ''' <summary>
        ''' The Nothing branch cannot be reached from the public overloads, because they throw
        ''' first; it only guards direct internal calls.
        ''' </summary>
        Private Shared Function LoadCheptel(ByVal numeroCheptel As IdentifiantCheptel, handler As EventHandler(Of DataProcessingEventArgs)) As ComplementCheptelCollection

            Dim col As ComplementCheptelCollection

            If numeroCheptel Is Nothing = True Then

                col = Nothing

            Else

                Dim db As NewLordarenDataWorker
                Dim dt As DataTable

                db = NewEdeDataWorker.NewInstance

                col = NewInstance

                ' Connecting before the read lets the handler receive the events raised while the
                ' table is fetched and filled.
                ConnectDataProcessingEvents(col, db, handler)

                dt = db.GetDataTable(handler,
                                                             CommandType.StoredProcedure, "ede.sp_getcol_CHEP_COMPLEMENTS_Cheptel",
                                                             New SqlParameter("@Cheptel", numeroCheptel.Numero))

                ' A missing table gives Nothing instead of an empty collection, while an empty
                ' table still gives an empty collection.
                If dt Is Nothing Then
                    col = Nothing
                Else
                    ' The base Fill turns the rows of the table into ComplementCheptel items.
                    col.Fill(True, False, dt)
                End If

                ' Matches the connect call above, so that the handler is detached once loading
                ' ends.
                DisconnectDataProcessingEvents(col, db, handler)

            End If

            Return col

        End Function

        ''' <summary>
        ''' The OnlyActif flag goes straight to the stored procedure, which does the filtering on
        ''' the database side.
        ''' </summary>
        Private Shared Function LoadAll(bOnlyActif As Boolean, handler As EventHandler(Of DataProcessingEventArgs)) As ComplementCheptelCollection

            Dim col As ComplementCheptelCollection
            Dim dt As DataTable
            Dim db As NewLordarenDataWorker

            db = NewEdeDataWorker.NewInstance

            col = ComplementCheptelCollection.NewInstance()

            ConnectDataProcessingEvents(col, db, handler)

            dt = db.GetDataTable(handler,
                                                         CommandType.StoredProcedure, "ede.sp_getcol_CHEP_COMPLEMENTS",
                                                         New SqlParameter("@OnlyActif", bOnlyActif))

            If dt Is Nothing Then
                col = Nothing
            Else
                col.Fill(True, False, dt)
            End If

            DisconnectDataProcessingEvents(col, db, handler)

            Return col

        End Function

        ''' <summary>
        ''' The organisme and the type code both come from typCompl, so the search is keyed by that
        ''' pair together with the date.
        ''' </summary>
        Private Shared Function LoadTypeDate(typCompl As TypeComplementCheptel, dtRech As DateOnly, handler As EventHandler(Of DataProcessingEventArgs)) As ComplementCheptelCollection

            Dim col As ComplementCheptelCollection
            Dim dt As DataTable
            Dim db As NewLordarenDataWorker

            db = NewEdeDataWorker.NewInstance

            col = ComplementCheptelCollection.NewInstance()

            ConnectDataProcessingEvents(col, db, handler)

            ' The handler is passed to GetDataTable as well as wired through the connect call
            ' above.
            dt = db.GetDataTable(handler,
                                                         CommandType.StoredProcedure, "ede.sp_getcol_CHEP_COMPLEMENTS_OrgaTypeDt",
                                                         New SqlParameter("@CdOrganisme", typCompl.CodeOrganisme),
                                                         New SqlParameter("@CdTypeComplement", typCompl.IdTypeComplement),
                                                         New SqlParameter("@DtRecherche", dtRech))

            If dt Is Nothing Then
                col = Nothing
            Else
                col.Fill(True, False, dt)
            End If

            DisconnectDataProcessingEvents(col, db, handler)

            Return col

        End Function

#End Region

    End Class

End Namespace
