Imports Microsoft.Data.SqlClient

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' A milk-recording sector (ede.SECTEUR_CL): its 3-character number and its controller. Two
    ''' sectors are equal when their numbers are.
    ''' </summary>
    <Serializable()>
    Public Class Secteur

        ''' <summary>
        ''' The fields are assigned once, in the constructor. Equals and GetHashCode depend on
        ''' _NumeroSecteur, so a sector's hash stays stable while it is used as a dictionary key.
        ''' </summary>
        Private ReadOnly _NumeroSecteur As String
        Private ReadOnly _NumeroControleur As String
        Private ReadOnly _NomControleur As String
        Private ReadOnly _PrenomControleur As String

        ''' <summary>
        ''' Calling ToString on a DBNull column gives an empty string, so none of these fields is
        ''' Nothing after a load.
        ''' </summary>
        Private Sub New(dRow As DataRow)
            _NumeroSecteur = dRow("NumSecteur").ToString()
            _NumeroControleur = dRow("NumControleur").ToString()
            _NomControleur = dRow("NomControleur").ToString()
            _PrenomControleur = dRow("PrenomControleur").ToString()
        End Sub

        Public ReadOnly Property NumeroSecteur As String
            Get
                Return _NumeroSecteur
            End Get
        End Property

        ''' <summary>The controller's code, as the activity rows (stats.CL_BILAN_ACTIVITE) name him.</summary>
        Public ReadOnly Property NumeroControleur As String
            Get
                Return _NumeroControleur
            End Get
        End Property

        Public ReadOnly Property NomControleur As String
            Get
                Return _NomControleur
            End Get
        End Property

        ''' <summary>First name and name ("Jean MULLER").</summary>
        Public ReadOnly Property NomControleurComplet As String
            Get
                ' Trim drops the joining space when one part is empty. With no first name, the
                ' result is just the name, with no leading space.
                Return (_PrenomControleur & " " & _NomControleur).Trim()
            End Get
        End Property

        ''' <summary>The sector, or Nothing for an unknown number.</summary>
        Public Shared Function GetSecteur(numeroSecteur As String) As Secteur
            Dim dRow As DataRow = NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "ede.sp_get_SECTEUR_CL",
                                                                            New SqlParameter("@NumSecteur", numeroSecteur))
            Return If(dRow Is Nothing, Nothing, New Secteur(dRow))
        End Function

        Public Shared Function SecteurExists(numeroSecteur As String) As Boolean
            ' Each call loads the full sector through GetSecteur, which means one database read
            ' per call, with no caching.
            Return GetSecteur(numeroSecteur) IsNot Nothing
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As Secteur = TryCast(obj, Secteur)
            ' Only the sector number is compared. Two sectors with the same number but different
            ' controllers are equal.
            Return other IsNot Nothing AndAlso other._NumeroSecteur = _NumeroSecteur
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Mapping Nothing to String.Empty matches the = used in Equals, because Visual Basic
            ' treats Nothing and "" as equal strings. Equal sectors therefore always hash alike.
            Return If(_NumeroSecteur, String.Empty).GetHashCode()
        End Function

        Public Shared Operator =(s1 As Secteur, s2 As Secteur) As Boolean
            ' Object.Equals treats two Nothing values as equal and one Nothing as unequal, and
            ' otherwise calls the overridden Equals. Writing s1 = s2 here would call this operator
            ' again.
            Return Object.Equals(s1, s2)
        End Operator

        Public Shared Operator <>(s1 As Secteur, s2 As Secteur) As Boolean
            ' This is defined as the negation of Object.Equals, so = and <> can never disagree.
            Return Not Object.Equals(s1, s2)
        End Operator

    End Class

End Namespace
