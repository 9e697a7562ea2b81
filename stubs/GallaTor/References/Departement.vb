' Stand-in for the GallaTor framework (outside code, not served by any registry), written from its callers in src/.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace GallaTor.Objets.References

    ''' <summary>
    ''' Département français ; la valeur est le numéro du département (BasRhin = 67, HautRhin = 68). Seuls ceux
    ''' que src nomme ont un nom : un autre numéro reste une valeur valide sans nom.
    ''' </summary>
    Public Enum Departement
        NonDefini = 0
        BasRhin = 67
        HautRhin = 68
        ''' <summary>Les deux départements alsaciens ensemble (67 et 68).</summary>
        Alsace = 6768
    End Enum

    Public Module DepartementExtensions

        ''' <summary>Numéro du département en chiffres, culture invariante ("68").</summary>
        <Extension()>
        Public Function ToNumberInvariantString(dept As Departement) As String
            Return CInt(dept).ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Nom du département ("Haut-Rhin") ; son numéro sur deux chiffres s'il n'a pas de nom ; vide si NonDefini.</summary>
        <Extension()>
        Public Function ToDepartementString(dept As Departement) As String
            Select Case dept
                Case Departement.NonDefini : Return String.Empty
                Case Departement.BasRhin : Return "Bas-Rhin"
                Case Departement.HautRhin : Return "Haut-Rhin"
                Case Departement.Alsace : Return "Alsace"
                Case Else : Return CInt(dept).ToString("00", CultureInfo.InvariantCulture)
            End Select
        End Function

    End Module

End Namespace
