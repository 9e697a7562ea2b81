Imports System.Runtime.Serialization
Imports GallaTor.Data
Imports Lordaren.Elevage.Objets
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  ''' <summary>Cotisations enregistrées ensemble.</summary>
  <Serializable()>
  Public NotInheritable Class CotisationCollection
    Inherits NewBaseEdeUpdatableDataEntityCollection(Of Cotisation)

    Private Sub New()
    End Sub

    Private Sub New(info As SerializationInfo, context As StreamingContext)
      MyBase.New(info, context)
    End Sub

    Public Shared Function NewInstance() As CotisationCollection
      Return New CotisationCollection
    End Function

    ''' <summary>Les cotisations d'un type de cotisation.</summary>
    Public Shared Function Load(typCotis As TypeCotisation, handler As EventHandler(Of DataProcessingEventArgs)) As CotisationCollection
      ArgumentNullException.ThrowIfNull(typCotis)
      Dim dWorker As Core.Data.NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
      Dim coll As CotisationCollection = NewInstance()
      ConnectDataProcessingEvents(coll, dWorker, handler)
      coll.Fill(dWorker.GetDataTable(handler, CommandType.StoredProcedure, "ede.sp_getcol_COT_COTISATION_Type",
          New SqlParameter("@IdTypeCotisation", typCotis.IdTypeCotisation)))
      DisconnectDataProcessingEvents(coll, dWorker, handler)
      Return coll
    End Function

  End Class

End Namespace
