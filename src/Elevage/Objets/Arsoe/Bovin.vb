Imports GallaTor.TimeDateHelpers
Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>A bovine as ede.BOVIN holds it: sex, birth date and breed types.</summary>
    <Serializable()>
    Public Class Bovin

        ''' <summary>
        ''' All fields are ReadOnly and set once from a row, so a Bovin never changes after it is
        ''' built.
        ''' </summary>
        Private ReadOnly _NumeroBovin As IdentifiantBovin
        Private ReadOnly _Sexe As Sexe
        Private ReadOnly _DateNaissance As DateOnly
        Private ReadOnly _TypeRacialPereIpg As TypeRacial
        Private ReadOnly _TypeRacialMereIpg As TypeRacial
        Private ReadOnly _TypeRacialSujet As TypeRacial

        Friend Sub New(dRow As DataRow)
            ' The identifier is rebuilt from the country code and number columns. These are the
            ' same two values Load sends to ede.sp_get_BOVIN.
            _NumeroBovin = New IdentifiantBovin(dRow("CpBovin").ToString(), dRow("NumBovin").ToString())
            ' The Sexe column is read as text and then converted to Integer. Non-numeric text
            ' throws InvalidCastException. Any integer casts to Sexe, even one that is not a named
            ' member.
            _Sexe = CType(CInt(dRow("Sexe").ToString()), Sexe)
            _DateNaissance = DateOnlyHelper.FromDB(dRow, "DtNaissance")
            ' FromCode turns DBNull or an empty code into Nothing, so each of the three breed
            ' properties may be Nothing.
            _TypeRacialPereIpg = TypeRacial.FromCode(dRow("CdRacePere"))
            _TypeRacialMereIpg = TypeRacial.FromCode(dRow("CdRaceMere"))
            _TypeRacialSujet = TypeRacial.FromCode(dRow("CdRace"))
        End Sub

        Public ReadOnly Property NumeroBovin As IdentifiantBovin
            Get
                Return _NumeroBovin
            End Get
        End Property

        Public ReadOnly Property Sexe As Sexe
            Get
                Return _Sexe
            End Get
        End Property

        Public ReadOnly Property DateNaissance As DateOnly
            Get
                Return _DateNaissance
            End Get
        End Property

        ''' <summary>Breed type of the sire; Nothing when unknown.</summary>
        Public ReadOnly Property TypeRacialPereIpg As TypeRacial
            Get
                Return _TypeRacialPereIpg
            End Get
        End Property

        ''' <summary>Breed type of the dam; Nothing when unknown.</summary>
        Public ReadOnly Property TypeRacialMereIpg As TypeRacial
            Get
                Return _TypeRacialMereIpg
            End Get
        End Property

        ''' <summary>Breed type of the animal; Nothing when unknown.</summary>
        Public ReadOnly Property TypeRacialSujet As TypeRacial
            Get
                Return _TypeRacialSujet
            End Get
        End Property

        ''' <summary>The animal, or Nothing for an unknown or invalid identifier.</summary>
        Public Shared Function Load(numero As IdentifiantBovin) As Bovin
            ' Returns before touching the database when the identifier is Nothing or fails
            ' IsValid.
            If numero Is Nothing OrElse Not numero.IsValid Then Return Nothing
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_BOVIN",
                                                                            New SqlParameter("@CpBovin", numero.CodePays),
                                                                            New SqlParameter("@NumBovin", numero.Numero))
            ' No row for that animal gives Nothing, not an exception.
            Return If(dRow Is Nothing, Nothing, New Bovin(dRow))
        End Function

    End Class

    ''' <summary>A breed type (type racial), known by its code ("66" Prim'Holstein ...).</summary>
    <Serializable()>
    Public Class TypeRacial

        Private ReadOnly _CodeRace As String

        ''' <summary>
        ''' Private, so only FromCode creates instances, and FromCode never gives a TypeRacial an
        ''' empty code.
        ''' </summary>
        Private Sub New(codeRace As String)
            _CodeRace = codeRace
        End Sub

        Public ReadOnly Property CodeRace As String
            Get
                Return _CodeRace
            End Get
        End Property

        ''' <summary>Nothing for a null or empty code.</summary>
        Friend Shared Function FromCode(value As Object) As TypeRacial
            ' Only length zero is rejected. A code of blanks such as " " still yields a
            ' TypeRacial.
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse value.ToString().Length = 0 Then Return Nothing
            Return New TypeRacial(value.ToString())
        End Function

    End Class

End Namespace
