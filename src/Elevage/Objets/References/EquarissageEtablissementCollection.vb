Imports System.Runtime.Serialization

Namespace Elevage.Objets.References

    ''' <summary>
    ''' Collection des établissements d'équarissage.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EquarissageEtablissementCollection
        Inherits NewBaseEdeUpdatableDataEntityCollection(Of EquarissageEtablissement)

#Region " CONSTRUCTEURS "

        ''' <summary>
        ''' Private, so outside code gets instances only from Load; it builds an empty collection
        ''' that Load then fills.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Deserialization constructor required by the ISerializable pattern; it passes info and
        ''' context straight to the base collection.
        ''' </summary>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region " LOAD "

        ''' <summary>Charge tous les établissements d'équarissage ; Nothing si la lecture échoue.</summary>
        Public Shared Function Load() As EquarissageEtablissementCollection
            Dim dt As DataTable = NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ref.sp_getcol_EQUA_ETABLISSEMENT_All")
            ' A failed read gives Nothing, not an empty collection, so callers must test the
            ' result before using it.
            If dt Is Nothing Then Return Nothing
            Dim col As New EquarissageEtablissementCollection()
            col.Fill(True, dt)
            Return col
        End Function

#End Region

    End Class

End Namespace
