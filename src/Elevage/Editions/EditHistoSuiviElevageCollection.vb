Imports GallaTor
Imports GallaTor.Core.Data
Imports GallaTor.Objets.Core
Imports Lordaren.Data
Imports Lordaren.Core.Data
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports Microsoft.Data.SqlClient
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GallaTor.Objets.Editions

Namespace Elevage.Editions

    ''' <summary>
    ''' Holds every follow-up rank of a single document, loaded together by document code.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EditHistoSuiviElevageCollection
        Inherits BaseUpdatableDataEntityCollection(Of EditHistoSuiviElevage)

#Region " Constructeurs "

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref="EditHistoSuiviElevageCollection"/>
        ''' </summary>
        Private Sub New()
            ' Appel du constructeur de la superclasse
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Initialise une nouvelle instance de la classe <see cref="EditHistoSuiviElevageCollection"/> à partir d'une instance de l'objet <see cref="SerializationInfo"/>
        ''' </summary>
        ''' <param name="info">L'objet <see cref="SerializationInfo"/> contenant les informations de la collection</param>
        ''' <param name="context">Le contexte de sérialisation</param>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            ' Appel du constructeur de la superclasse
            MyBase.New(info, context)
        End Sub

#End Region ' Constructeurs

#Region " Propriétés "

        ''' <summary>
        ''' Obtient l'objet <see cref="DBWorker"/> chargé de la persistance physique des données <u>couplée</u> à cette collection
        ''' </summary>
        ''' <remarks>Cette propriété <u>doit</u> être redéfinie par des classes dérivées pour permettre la sauvegarde physique dans la source de données.</remarks>
        Protected Overrides ReadOnly Property UpdateDataWorker As DBWorker
            Get
                ' A new worker on each access, used for saving the whole collection.
                Return NewEdeDataWorker.NewInstance
            End Get
        End Property

#End Region ' Propriétés

#Region " Méthodes "

        ''' <inheritdoc/>
        ''' <remarks>
        ''' Implémente la sérialisation personnalisée du type <see cref="EditHistoSuiviElevageCollection"/>
        ''' </remarks>
        <System.Security.SecurityCritical>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' Appel de l'implémentation de la classe de base qui fait appel à la méthode GetObjectData() de chaque élément de la collection
            ' --> S'assure que la sérialisation des enregistrements est correctement gérée
            MyBase.GetObjectData(info, context)
        End Sub

        ''' <inheritdoc/>
        Protected Overrides Sub OnListChanged(e As ListChangedEventArgs)
            ' Bloque l'envoi de l'événement ListChange 
            Dim listChangedLockId As Guid = LockListChangedEvent()

            ' Adding or removing a rank changes which rank is the highest. Every active item
            ' therefore refreshes its cached maximum before listeners are told. Without this, a
            ' stale item could still report itself as the last rank.
            For Each EditSuivi As EditHistoSuiviElevage In ActiveItems
                EditSuivi.ForceReloadRangMaximum()
            Next

            ' Débloque l'envoi de l'événement ListChange
            UnlockListChangedEvent(listChangedLockId)

            ' The event is raised only after unlocking, so the reloads above raise no nested
            ' ListChanged events, and listeners see the refreshed maximums.
            MyBase.OnListChanged(e)
        End Sub

        ''' <summary>
        ''' Créer une nouvelle instance de <see cref="EditHistoSuiviElevageCollection"/>
        ''' </summary>
        ''' <returns>Une instance de <see cref="EditHistoSuiviElevageCollection"/></returns>
        Public Shared Function NewInstance() As EditHistoSuiviElevageCollection
            ' Creates an empty collection with no database access.
            Return New EditHistoSuiviElevageCollection
        End Function

        ''' <summary>
        ''' Créer une nouvelle instance de <see cref="EditHistoSuiviElevageCollection"/>
        ''' </summary>
        ''' <param name="queryResult">Une <see cref="IEnumerable(Of EditHistoSuiviElevage)" /> servant à alimenter la collection</param>
        ''' <returns>Une instance de <see cref="EditHistoSuiviElevageCollection"/></returns>
        Public Shared Function NewInstance(queryResult As IEnumerable(Of EditHistoSuiviElevage)) As EditHistoSuiviElevageCollection
            ' The collection is filled from an existing set of entities rather than from a query.
            Dim tmp As EditHistoSuiviElevageCollection = NewInstance()
            tmp.InitializeCollection(queryResult)
            Return tmp
        End Function

        ''' <summary>
        ''' Without a handler, no progress events are reported during loading.
        ''' </summary>
        Public Overloads Shared Function Load(cdEditHisto As Integer) As EditHistoSuiviElevageCollection
            Return InternalLoad(cdEditHisto, Nothing)
        End Function

        ''' <summary>
        ''' The handler receives the worker's progress events for the duration of this load only.
        ''' </summary>
        Public Overloads Shared Function Load(cdEditHisto As Integer, handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoSuiviElevageCollection
            Return InternalLoad(cdEditHisto, handler)
        End Function

        Private Overloads Shared Function InternalLoad(cdEditHisto As Integer, handler As EventHandler(Of DataProcessingEventArgs)) As EditHistoSuiviElevageCollection
            ' A code of 0 or below never matches a stored document. An empty collection is
            ' returned without querying the database.
            If cdEditHisto <= 0 Then
                Return New EditHistoSuiviElevageCollection
            End If

            Dim edeWorker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance
            Dim tmp As EditHistoSuiviElevageCollection = NewInstance()
            ' The events are connected before the query so the handler sees its progress. They are
            ' disconnected afterwards so the worker holds no reference to the handler.
            ConnectDataProcessingEvents(tmp, edeWorker, handler)

            Dim suivisTable As DataTable = edeWorker.GetDataTable(handler, CommandType.StoredProcedure, "ede.sp_getcol_EDI_HISTO_SUIVI",
                {
                    New SqlParameter("@CdEditHisto", cdEditHisto)
                })

            ' When the procedure yields no table, the result is Nothing. Callers must therefore
            ' handle both Nothing and an empty collection.
            If suivisTable Is Nothing Then
                tmp = Nothing
            Else
                tmp.Fill(True, suivisTable)
            End If

            DisconnectDataProcessingEvents(tmp, edeWorker, handler)
            Return tmp
        End Function

#End Region ' Méthodes

    End Class

End Namespace
