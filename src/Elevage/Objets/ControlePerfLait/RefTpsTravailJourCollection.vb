' Loads every RefTpsTravailJour row from the stored procedure
' ref.sp_getcol_CL_TPS_TRAVAIL_JOUR_All into one collection, or wraps a sequence of entities that
' already exist. Both Load overloads go through InternalLoad, which wires the optional progress
' handler to the data worker and the collection before the query and unwires it afterwards. The
' constructors are private, so code outside the class creates instances only through the shared
' NewInstance factories.
#Region " Option(s) "

Option Explicit On
Option Infer Off
Option Strict On

#End Region

#Region " Imports "

Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core
Imports Lordaren.Core.Data
Imports Lordaren.Data

#End Region

Namespace Elevage.Objets.ControlePerfLait

#Region " Collection RefTpsTravailJour "

    <Serializable>
    Public NotInheritable Class RefTpsTravailJourCollection
        Inherits NewBaseEdeUpdatableDataEntityCollection(Of RefTpsTravailJour)

#Region " Constructeur(s) "

        Private Sub New()
            Call MyBase.New()
        End Sub

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Call MyBase.New(info, context)
        End Sub

#End Region

#Region " Serialisation "

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Call MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region " Méthodes d'accès aux données "

        Public Shared Function NewInstance() As RefTpsTravailJourCollection
            Return New RefTpsTravailJourCollection()
        End Function

        ''' <summary>
        ''' Starts from an empty collection and passes the whole sequence to the base
        ''' InitializeCollection.
        ''' </summary>
        Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of RefTpsTravailJour)) As RefTpsTravailJourCollection
            Dim x As RefTpsTravailJourCollection = RefTpsTravailJourCollection.NewInstance()
            Call x.InitializeCollection(queryResult)
            Return x
        End Function

        Public Shared Function Load() As RefTpsTravailJourCollection
            Return RefTpsTravailJourCollection.InternalLoad(Nothing)
        End Function

        Public Shared Function Load(ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As RefTpsTravailJourCollection
            Return RefTpsTravailJourCollection.InternalLoad(handler)
        End Function

        ''' <summary>
        ''' The data worker, the new collection and the handler are tied together for the duration
        ''' of one query only. A Nothing handler is passed through unchanged.
        ''' </summary>
        Private Shared Function InternalLoad(ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As RefTpsTravailJourCollection

            Dim x As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
            Dim c As RefTpsTravailJourCollection = RefTpsTravailJourCollection.NewInstance()
            Call BaseDataEntityCollection(Of RefTpsTravailJour).ConnectDataProcessingEvents(c, x, handler)
            Dim t As DataTable = x.GetDataTable(handler, CommandType.StoredProcedure, "ref.sp_getcol_CL_TPS_TRAVAIL_JOUR_All")
            ' When no table comes back, the result is Nothing rather than an empty collection, so
            ' callers of Load must test for Nothing.
            If t Is Nothing Then
                c = Nothing
            Else
                Call c.Fill(True, t)
            End If
            ' Runs on both branches after Fill, matching the connect call made before the query.
            Call BaseDataEntityCollection(Of RefTpsTravailJour).DisconnectDataProcessingEvents(c, x, handler)

            Return c
        End Function

#End Region

    End Class

#End Region

End Namespace
