Imports GallaTor.Objets.References
Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets

  ''' <summary>
  ''' Bordereau de transfert des dettes à l'ATM : la campagne, les factures transférées et les dates
  ''' des envois déjà faits (ede.ATM_BORDEREAU).
  ''' </summary>
  Public Class BordereauTransDetteAtm

    Private Sub New(dRow As DataRow)
      IdBordereau = CInt(dRow("IdBordereau"))
      Campagne = New Annee(CInt(dRow("CdAnnee")))
    End Sub

    Public ReadOnly Property IdBordereau As Integer
    Public ReadOnly Property Campagne As Annee

    Public ReadOnly Property Factures As FactureCollection
      Get
        Return FactureCollection.Load("ede.sp_getcol_FAC_FACTURE_BordereauAtm", New SqlParameter("@IdBordereau", IdBordereau))
      End Get
    End Property

    ''' <summary>Dates des envois du bordereau.</summary>
    Public ReadOnly Property Envois As List(Of DateTime)
      Get
        Return NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_ATM_BORDEREAU_ENVOI",
            New SqlParameter("@IdBordereau", IdBordereau)).AsEnumerable().Select(Function(r) CDate(r("DtEnvoi"))).ToList()
      End Get
    End Property

    ''' <summary>Le bordereau, ou Nothing.</summary>
    Public Shared Function Load(idBordereau As Integer) As BordereauTransDetteAtm
      Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_ATM_BORDEREAU", New SqlParameter("@IdBordereau", idBordereau))
      Return If(dRow Is Nothing, Nothing, New BordereauTransDetteAtm(dRow))
    End Function

  End Class

End Namespace
