Namespace Core.Objets

    ''' <summary>
    ''' Who may display, add, modify or delete an entity.
    ''' </summary>
    Public Enum RegleAutorisationEntite
        Autorise
        AutoriseSansProprietaire
        Technicien
        Administrateur
        Autorisation_SiDroitObjet
        Autorisation_SiDroitWrite
    End Enum

End Namespace
