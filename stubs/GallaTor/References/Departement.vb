' Stand-in for the GallaTor framework (outside code, not served by any registry), written from its callers in src/.
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace GallaTor.Objets.References

    ''' <summary>
    ''' Département français ; la valeur est le numéro du département (BasRhin = 67, HautRhin = 68). Seuls les
    ''' départements du Grand Est et voisins sont nommés : un autre numéro reste une valeur valide sans nom.
    ''' </summary>
    Public Enum Departement
        NonDefini = 0
        Ardennes = 8
        Aube = 10
        Doubs = 25
        Marne = 51
        HauteMarne = 52
        MeurtheEtMoselle = 54
        Meuse = 55
        Moselle = 57
        BasRhin = 67
        HautRhin = 68
        HauteSaone = 70
        Vosges = 88
        TerritoireDeBelfort = 90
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
                Case Departement.Ardennes : Return "Ardennes"
                Case Departement.Aube : Return "Aube"
                Case Departement.Doubs : Return "Doubs"
                Case Departement.Marne : Return "Marne"
                Case Departement.HauteMarne : Return "Haute-Marne"
                Case Departement.MeurtheEtMoselle : Return "Meurthe-et-Moselle"
                Case Departement.Meuse : Return "Meuse"
                Case Departement.Moselle : Return "Moselle"
                Case Departement.BasRhin : Return "Bas-Rhin"
                Case Departement.HautRhin : Return "Haut-Rhin"
                Case Departement.HauteSaone : Return "Haute-Saône"
                Case Departement.Vosges : Return "Vosges"
                Case Departement.TerritoireDeBelfort : Return "Territoire de Belfort"
                Case Departement.Alsace : Return "Alsace"
                Case Else : Return CInt(dept).ToString("00", CultureInfo.InvariantCulture)
            End Select
        End Function

    End Module

End Namespace
