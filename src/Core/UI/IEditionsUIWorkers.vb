Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets

Namespace Core.UI

    ''' <summary>Which tiers a screen lets the user pick.</summary>
    Public Enum TiersFilterMode
        ''' <summary>Only tiers that hold a herd.</summary>
        SeulementTiersCheptel
        ''' <summary>The tiers on the main holding.</summary>
        SurExploitationPrincipale
    End Enum

    ''' <summary>Back-end of the mass edition screen.</summary>
    Public Interface IEditionMasseUIWorker
        ''' <summary>
        ''' The mass screen asks its worker whether to show the reply-tracking option and the cattle
        ''' farming-type panel.
        ''' </summary>
        ReadOnly Property ShowSuiviReponse As Boolean
        ReadOnly Property ShowTypeElevageBovinPanel As Boolean
        ''' <summary>
        ''' The mailing built by LoadPublipostage; ResetPublipostage clears it.
        ''' </summary>
        ReadOnly Property Publipostage As IBasePublipostage
        ReadOnly Property Items As IEntityCollection
        ''' <summary>
        ''' Unlike the other screens' workers, this one returns a typed sequence of templates rather
        ''' than Object.
        ''' </summary>
        Function LoadEditions(an As Annee, orga As Organisme) As IEnumerable(Of BaseModeleEdition)
        Sub LoadPublipostage(modele As BaseModeleEdition, an As Annee)
        Sub ResetPublipostage()
        ''' <summary>
        ''' Takes the same parameters as IEditionMasseElevage.RechercheEditMasse: a maximum count, a
        ''' department and four Boolean herd kinds.
        ''' </summary>
        Sub RechercherMasse(iMaxElements As Integer, departement As Departement, bElevHcp As Boolean, bElevCpl As Boolean, bElevCpv As Boolean, bElevCplv As Boolean)
        Sub SelectAll()
        Sub SelectNone()
    End Interface

    ''' <summary>Back-end of the one-off edition screen.</summary>
    Public Interface IEditionPonctuelleUIWorker
        ReadOnly Property ShowSuiviReponse As Boolean
        ''' <summary>
        ''' A TypeTiersEnum, whose members start at 1.
        ''' </summary>
        ReadOnly Property TypeTiersDefaut As TypeTiersEnum
        ''' <summary>
        ''' Tells the screen which tiers it may offer, per TiersFilterMode.
        ''' </summary>
        ReadOnly Property AllowedTiers As TiersFilterMode
        ReadOnly Property NumTiersEnabled As Boolean
        ReadOnly Property Publipostage As IBasePublipostage
        ReadOnly Property Items As IEntityCollection
        ''' <summary>
        ''' Returns Object here, so the screen must know the actual type the implementation gives.
        ''' </summary>
        Function LoadEditions(an As Annee, orga As Organisme) As Object
        Sub LoadPublipostage(modele As BaseModeleEdition, an As Annee)
        Sub ResetPublipostage()
        ''' <summary>
        ''' The one-off screen builds its list one tiers at a time, through Ajouter and Supprimer.
        ''' </summary>
        Sub Ajouter(entity As Tiers)
        Sub Supprimer(entity As Tiers)
        Sub SelectAll()
        Sub SelectNone()
    End Interface

    ''' <summary>Back-end of the reminders screen.</summary>
    Public Interface IEditionRelancesUIWorker
        ReadOnly Property Publipostage As IBasePublipostage
        ReadOnly Property Items As IEntityCollection
        Function LoadEditions(an As Annee, orga As Organisme) As Object
        ''' <summary>
        ''' Both arguments are plain counts: a maximum number of records and a number of days.
        ''' </summary>
        Sub RechercheRelance(maxRecords As Integer, nbJoursDernierEnvoi As Integer)
        Sub LoadPublipostage(modele As BaseModeleEdition, an As Annee)
        Sub ResetPublipostage()
        Sub SelectAll()
        Sub SelectNone()
    End Interface

    ''' <summary>Back-end of the reply registration screen.</summary>
    Public Interface IEnregistreReponsesUIWorker
        ReadOnly Property Publipostage As IBasePublipostage
        ReadOnly Property Items As IEntityCollection
        Function LoadEditions(an As Annee, orga As Organisme) As Object
        ''' <summary>
        ''' Applies one reply code, passed as a string.
        ''' </summary>
        Sub EnregistreReponse(codeReponse As String)
        ''' <summary>
        ''' Searches by department, the same Departement type the mass search takes.
        ''' </summary>
        Sub RechercheNonReponse(dept As Departement)
        Sub LoadPublipostage(modele As BaseModeleEdition, an As Annee)
        Sub ResetPublipostage()
        ''' <summary>
        ''' Takes an IEditHistoView here, whereas the history screen's Reedition takes a
        ''' BaseEditHistoView.
        ''' </summary>
        Sub Reedition(editView As IEditHistoView)
        Sub SelectAll()
        Sub SelectNone()
    End Interface

    ''' <summary>Back-end of the edition history screen.</summary>
    Public Interface IHistoriqueEditionsUIWorker
        ReadOnly Property Publipostage As IBasePublipostage
        ReadOnly Property TypeTiersDefaut As TypeTiersEnum
        ReadOnly Property AllowedTiers As TiersFilterMode
        ReadOnly Property NumTiersEnabled As Boolean
        ''' <summary>
        ''' The history screen loads a mailing from a history view instead of from a template and a
        ''' year.
        ''' </summary>
        Sub LoadPublipostage(editView As BaseEditHistoView)
        Sub ResetPublipostage()
        Sub Reedition(editView As BaseEditHistoView)
        ''' <summary>
        ''' Returns a Boolean telling the screen the outcome of the update.
        ''' </summary>
        Function UpdateEdition(editView As BaseEditHistoView) As Boolean
        ''' <summary>
        ''' Searches the editions of one tiers. The result is typed Object, as LoadEditions is on
        ''' the other screens.
        ''' </summary>
        Function RechercheEditions(ti As Tiers) As Object
    End Interface

End Namespace
