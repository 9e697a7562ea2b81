Namespace Elevage.Objets.OpCom

    ''' <summary>
    ''' Sens des mouvements d'un fichier OpCom. Stocké en entier : la numérotation ne doit pas changer,
    ''' et Entree est trié avant Sortie.
    ''' </summary>
    Public Enum TypeMouvementOpCom
        Entree = 0
        Sortie = 1
    End Enum

    ''' <summary>Etat du traitement d'un fichier OpCom (stocké en entier).</summary>
    Public Enum StatutFichierOpCom
        NonTraite = 0
        Traite = 1
        EnCours = 2
        EnErreur = 3
    End Enum

    ''' <summary>Organisation des dossiers où chercher les fichiers OpCom.</summary>
    Public Enum FindFilesOpComMode
        NonDefini = 0
        ''' <summary>Un dossier par année (nom finissant par yyyy), puis un par semaine (nom finissant par ww).</summary>
        StructureAnneeSemaine = 1
    End Enum

End Namespace
