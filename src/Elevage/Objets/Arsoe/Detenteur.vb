Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>Détenteur d'animaux : son nom, son adresse et ses téléphones (ede.DETENTEUR).</summary>
    Public Class Detenteur

        Private Sub New(dRow As DataRow)
            ' Every column goes through ToString, and a DBNull turns into an empty string, so the
            ' properties are never Nothing. FormatTelephone depends on this because it reads
            ' Length without checking for Nothing.
            Civilite = dRow("Civilite").ToString()
            Nom = dRow("Nom").ToString()
            Adresse1 = dRow("Adresse1").ToString()
            Adresse2 = dRow("Adresse2").ToString()
            CodePostal = dRow("CodePostal").ToString()
            Commune = dRow("Commune").ToString()
            Telephone1 = dRow("Telephone1").ToString()
            Telephone2 = dRow("Telephone2").ToString()
        End Sub

        Public ReadOnly Property Civilite As String
        Public ReadOnly Property Nom As String
        Public ReadOnly Property Adresse1 As String
        Public ReadOnly Property Adresse2 As String
        Public ReadOnly Property CodePostal As String
        Public ReadOnly Property Commune As String
        Public ReadOnly Property Telephone1 As String
        Public ReadOnly Property Telephone2 As String

        ''' <summary>"03 89 12 34 56" for 10 digits, else as stored.</summary>
        Public ReadOnly Property Telephone1Formatted As String
            Get
                Return FormatTelephone(Telephone1)
            End Get
        End Property

        Public ReadOnly Property Telephone2Formatted As String
            Get
                Return FormatTelephone(Telephone2)
            End Get
        End Property

        Private Shared Function FormatTelephone(tel As String) As String
            ' Only the length is checked, not the digits; for example "+33389123456" has 12
            ' characters and is returned unchanged.
            If tel.Length <> 10 Then Return tel
            ' Cuts the number into five pairs, starting at indexes 0, 2, 4, 6 and 8; "0389123456"
            ' becomes "03 89 12 34 56".
            Return String.Join(" ", Enumerable.Range(0, 5).Select(Function(i) tel.Substring(i * 2, 2)))
        End Function

        ''' <summary>The holder, or Nothing.</summary>
        Public Shared Function Load(pays As String, numero As String) As Detenteur
            ' Looks up the holder by country code and number with ede.sp_get_DETENTEUR; when no
            ' row is found the result is Nothing.
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_DETENTEUR",
                                                                           New SqlParameter("@CpDetenteur", pays), New SqlParameter("@NumDetenteur", numero))
            Return If(dRow Is Nothing, Nothing, New Detenteur(dRow))
        End Function

    End Class

End Namespace
