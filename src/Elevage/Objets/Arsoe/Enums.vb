Namespace Elevage.Objets.Arsoe

    ''' <summary>Sex of an animal; stored as "0", "1" or "2".</summary>
    Public Enum Sexe
        Indefini = 0
        Male = 1
        Femelle = 2
    End Enum

    ''' <summary>Production type of a bovine category; stored as an Int32 (column Race).</summary>
    Public Enum TypeProduction
        Lait = 1
        Viande = 2
        Export = 3
    End Enum

    ''' <summary>Whether a bovine category holds cows; stored as an Int32 (column EstVache).</summary>
    Public Enum TypeAnimal
        Autre = 0
        Vache = 1
    End Enum

End Namespace
