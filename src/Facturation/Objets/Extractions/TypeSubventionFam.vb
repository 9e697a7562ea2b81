Namespace Facturation.Objets.Extractions

    ''' <summary>FAM subsidy of a levy (see TypeSubventionFamConverter for the labels).</summary>
    Public Enum TypeSubventionFam
        Aucun
        Plaine
        Montagne
        PlaineMontagne
        NonDefini
    End Enum

End Namespace
