Imports GallaTor.TimeDateHelpers

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' A period during which a herd produces one species ("B" bovine, "O" ovine, "C" caprine,
    ''' "P" porcine, "V" poultry); an open period has no end date.
    ''' </summary>
    <Serializable()>
    Public Class PeriodeProduction

        Private ReadOnly _Espece As String
        Private ReadOnly _DateDebutProduction As DateOnly
        Private ReadOnly _DateFinProduction As DateOnly

        Private Sub New(dRow As DataRow)
            _Espece = dRow("Espece").ToString()
            _DateDebutProduction = DateOnlyHelper.FromDB(dRow, "DtDebutProduction")
            _DateFinProduction = DateOnlyHelper.FromDB(dRow, "DtFinProduction")
        End Sub

        Public ReadOnly Property Espece As String
            Get
                Return _Espece
            End Get
        End Property

        ''' <summary>DateOnly.MinValue (Nothing) while the period is open.</summary>
        Public ReadOnly Property DateFinProduction As DateOnly
            Get
                Return _DateFinProduction
            End Get
        End Property

        ''' <summary>Started, and open or ending today or later.</summary>
        Public ReadOnly Property EstActif As Boolean
            Get
                Dim today As DateOnly = DateOnlyHelper.Now
                Return _DateDebutProduction <= today AndAlso (_DateFinProduction = Nothing OrElse _DateFinProduction >= today)
            End Get
        End Property

        ''' <summary>The periods of a herd, oldest first.</summary>
        Friend Shared Function LoadCheptel(numero As IdentifiantCheptel) As List(Of PeriodeProduction)
            Dim dtbl As DataTable = NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_CHEPTEL_PERIODE_PRODUCTION_Cheptel",
                                                                                Cheptel.ParametresCheptel(numero))
            Dim periodes As New List(Of PeriodeProduction)
            If dtbl IsNot Nothing Then
                For Each dRow As DataRow In dtbl.Rows
                    periodes.Add(New PeriodeProduction(dRow))
                Next
            End If
            Return periodes
        End Function

    End Class

End Namespace
