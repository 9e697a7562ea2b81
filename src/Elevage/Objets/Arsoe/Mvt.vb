Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>Cause of a movement, by its code ("N" birth, "A" purchase, "P" boarding ...).</summary>
    <Serializable()>
    Public Class CauseMouvement

        Public Sub New(code As String)
            Me.Code = code
        End Sub

        Public ReadOnly Property Code As String

    End Class

    ''' <summary>
    ''' Entry of a bovine in a herd, as ede.MVT_BOVIN holds the movements of the Arsoe file.
    ''' </summary>
    <Serializable()>
    Public Class Mvt

        Private ReadOnly _NumeroBovin As IdentifiantBovin
        Private ReadOnly _CauseEntree As CauseMouvement

        Friend Sub New(dRow As DataRow)
            _NumeroBovin = New IdentifiantBovin(dRow("CpBovin").ToString(), dRow("NumBovin").ToString())
            _CauseEntree = New CauseMouvement(dRow("CauseEntree").ToString())
        End Sub

        Public ReadOnly Property NumeroBovin As IdentifiantBovin
            Get
                Return _NumeroBovin
            End Get
        End Property

        Public ReadOnly Property CauseEntree As CauseMouvement
            Get
                Return _CauseEntree
            End Get
        End Property

        ''' <summary>Date of the last load of the Arsoe movement file.</summary>
        Public Shared ReadOnly Property DateChargementFichier As DateOnly
            Get
                Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_MVT_BOVIN_DateChargement")
                Return DateOnlyHelper.FromDB(dRow, "DtChargement")
            End Get
        End Property

    End Class

    ''' <summary>The bovines present in a herd at a date, each with its entry.</summary>
    <Serializable()>
    Public Class MvtCollection
        Inherits List(Of Mvt)

        Public Shared Function NewInstance() As MvtCollection
            Return New MvtCollection()
        End Function

        Private Shared Function Load(procedure As String, chept As Cheptel, dt As DateOnly, ParamArray parameters As SqlParameter()) As MvtCollection
            Dim dtbl As DataTable = NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, procedure,
                chept.ParametresCheptel().Append(New SqlParameter("@DtEffectif", dt)).Concat(parameters).ToArray())
            If dtbl Is Nothing Then Return Nothing
            Dim coll As New MvtCollection()
            For Each dRow As DataRow In dtbl.Rows
                coll.Add(New Mvt(dRow))
            Next
            Return coll
        End Function

        ''' <summary>The bovines present in the herd at the date; Nothing when the read fails.</summary>
        Public Shared Function LoadFromCheptel(chept As Cheptel, dt As DateOnly) As MvtCollection
            Return Load("ede.sp_getcol_MVT_BOVIN_Cheptel", chept, dt)
        End Function

        ''' <summary>
        ''' The bovines present in the herd at the date of one production type, sex and kind, aged
        ''' (in months) from ageDebut included to ageFin excluded; Nothing when the read fails.
        ''' </summary>
        Public Shared Function LoadFromCheptelGroupeAge(chept As Cheptel, dt As DateOnly, typeProd As TypeProduction, sexe As Sexe, typeAnim As TypeAnimal, ageDebut As Integer, ageFin As Integer) As MvtCollection
            Return Load("ede.sp_getcol_MVT_BOVIN_CheptelGroupeAge", chept, dt,
                        New SqlParameter("@TypeProduction", typeProd), New SqlParameter("@Sexe", sexe), New SqlParameter("@TypeAnimal", typeAnim),
                        New SqlParameter("@AgeDebut", ageDebut), New SqlParameter("@AgeFin", ageFin))
        End Function

    End Class

End Namespace
