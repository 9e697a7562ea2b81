Namespace Elevage.Editions

    ''' <summary>The edition templates of the livestock module (IdEdition of ede.EDI_MODELE).</summary>
    Public Enum IdPublipostage
        Aucun = 0
        ''' <summary>Check list of a herd's stock of N98 cattle tags, to return.</summary>
        ListeVerifN98 = 1
        ''' <summary>Detail of a herd's electronic cattle tags over a period.</summary>
        BilanBoucBovinElec = 2
    End Enum

    ''' <summary>Kind of document a template prints.</summary>
    Public Enum TypeDocEdit
        NonDefini = 0
        ''' <summary>A printed list.</summary>
        Etat = 1
        ''' <summary>A Word document.</summary>
        DocumentWord = 2
    End Enum

    ''' <summary>Type of the object an edition is linked to (EditLinkedObjectElevage.TypeObjet).</summary>
    Public Enum LinkedObject
        NoLink = 0
        Cheptel = 1
        Commande = 2
        Facture = 3
    End Enum

End Namespace
