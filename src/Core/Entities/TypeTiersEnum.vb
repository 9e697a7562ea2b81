Namespace Core.Entities

    ''' <summary>
    ''' Kind of a third party (tiers) as a search or an edition history names it; stored as an Int32
    ''' (column TypeTiers). 0 means no tiers.
    ''' </summary>
    Public Enum TypeTiersEnum
        ''' <summary>A farmer, through one of his herds.</summary>
        Eleveur = 1
        ''' <summary>The herd of the farmer's main holding.</summary>
        SurExploitationPrincipale = 2
        ''' <summary>A herd seen from its milk-recording sector.</summary>
        Secteur = 3
    End Enum

End Namespace
