Imports GallaTor.Data
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' Number of bovine ear tags of one type ("4" classic, "8" electronic notification) and one
    ''' electronic technology (HDX, FDX; none for conventional tags) placed in a herd over a period.
    ''' </summary>
    <Serializable()>
    Public Class BilanBoucleBovin

        Private ReadOnly _NumeroCheptel As IdentifiantCheptel
        Private ReadOnly _TypeBoucle As String
        Private ReadOnly _TypeElectronique As String
        Private ReadOnly _NombreBoucles As Integer

        Friend Sub New(dRow As DataRow)
            _NumeroCheptel = New IdentifiantCheptel(dRow("CpCheptel").ToString(), dRow("NumCheptel").ToString())
            _TypeBoucle = dRow("TypeBoucle").ToString()
            _TypeElectronique = dRow("TypeElectronique").ToString()
            _NombreBoucles = CInt(dRow("NombreBoucles"))
        End Sub

        Public ReadOnly Property NumeroCheptel As IdentifiantCheptel
            Get
                Return _NumeroCheptel
            End Get
        End Property

        Public ReadOnly Property TypeBoucle As String
            Get
                Return _TypeBoucle
            End Get
        End Property

        Public ReadOnly Property TypeElectronique As String
            Get
                Return _TypeElectronique
            End Get
        End Property

        Public ReadOnly Property NombreBoucles As Integer
            Get
                Return _NombreBoucles
            End Get
        End Property

    End Class

    ''' <summary>Ear tags placed over a period, per herd, type and technology.</summary>
    <Serializable()>
    Public Class BilanBoucleBovinCollection
        Inherits List(Of BilanBoucleBovin)

        ''' <summary>The rows of a procedure taking the period's first and last days.</summary>
        Friend Shared Function LoadBilan(procedure As String, debut As DateOnly, fin As DateOnly, handler As EventHandler(Of DataProcessingEventArgs)) As BilanBoucleBovinCollection
            Dim dtbl As DataTable = NewEdeDataWorker.NewInstance().GetDataTable(handler, CommandType.StoredProcedure, procedure,
                                                                                New SqlParameter("@DtDebut", debut),
                                                                                New SqlParameter("@DtFin", fin))
            Dim coll As New BilanBoucleBovinCollection()
            If dtbl IsNot Nothing Then
                For Each dRow As DataRow In dtbl.Rows
                    coll.Add(New BilanBoucleBovin(dRow))
                Next
            End If
            Return coll
        End Function

        ''' <summary>Electronic ear tags placed from debut to fin, per herd, type and technology.</summary>
        Public Shared Function LoadBilanElec(debut As DateOnly, fin As DateOnly, handler As EventHandler(Of DataProcessingEventArgs)) As BilanBoucleBovinCollection
            Return LoadBilan("ede.sp_getcol_BILAN_BOUCLE_BOVIN_Elec", debut, fin, handler)
        End Function

        ''' <summary>Boucles conventionnelles posées de debut à fin, par cheptel et type.</summary>
        Public Shared Function LoadBilanConv(debut As DateOnly, fin As DateOnly, handler As EventHandler(Of DataProcessingEventArgs)) As BilanBoucleBovinCollection
            Return LoadBilan("ede.sp_getcol_BILAN_BOUCLE_BOVIN_Conv", debut, fin, handler)
        End Function

    End Class

End Namespace
