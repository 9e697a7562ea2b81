' Stand-in for the GallaTor framework (GallaTor.Objets.Editions: mailings and their screen workers),
' outside code that no registry serves: only the members that src/ calls, written from its callers.
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References

Namespace GallaTor.Objets.Editions

    ''' <summary>What a group of documents records when it prints.</summary>
    Public Enum SuiviBehaviour
        ''' <summary>Nothing is recorded.</summary>
        Aucun = 0
        ''' <summary>Each print is recorded as an edition history.</summary>
        Historique = 1
        ''' <summary>Each print is recorded and awaits a reply.</summary>
        SuiviReponse = 2
    End Enum

    ''' <summary>A mailing that looks for the editions to remind.</summary>
    Public Interface IEditionRelance
        Sub RechercheRelance(maxRecords As Integer, nbJours As Integer)
    End Interface

    ''' <summary>A mailing whose editions await a reply.</summary>
    Public Interface ISuiviReponse
        Sub EnregistreReponse(codeReponse As String)
        Sub RechercheNonReponse(dept As Departement)
    End Interface

    ''' <summary>A mailing, whatever the type of its items.</summary>
    Public Interface IBasePublipostage
        Property Modele As BaseModeleEdition
        ReadOnly Property Annee As Annee
        ReadOnly Property Items As IEntityCollection
        ReadOnly Property RelanceItems As IEntityCollection
        ReadOnly Property AttenteReponseItems As IEntityCollection
        Sub SelectAll()
        Sub SelectNone()
        Function Imprimer(mode As ModeEdition) As Integer
        Function ImprimerRelances() As Integer
        Function Reediter(editView As IEditHistoView) As Boolean
    End Interface

    ''' <summary>The items of a mailing.</summary>
    <Serializable()>
    Public NotInheritable Class PublipostageItemCollection(Of T As BaseEntity)
        Inherits BaseEntityCollection(Of T)

        Public Sub New()
        End Sub

    End Class

    ''' <summary>
    ''' The documents printed for one item of a mailing; each print is recorded as an edition history
    ''' of the template CodeModele, as ComportementSuivi says.
    ''' </summary>
    Public MustInherit Class BaseOfficeGroupeDocument(Of TEntity As BaseEntity)

        Protected Sub New(comportementSuivi As SuiviBehaviour)
            Me.ComportementSuivi = comportementSuivi
        End Sub

        Public ReadOnly Property ComportementSuivi As SuiviBehaviour

        ''' <summary>The template whose editions are recorded.</summary>
        Public Property CodeModele As Int32

        ''' <summary>Prints the documents of one entity; False when nothing was printed.</summary>
        Protected MustOverride Function ImprimerDocuments(entity As TEntity) As Boolean

        ''' <summary>A new history of the entity with its first follow-up.</summary>
        Protected MustOverride Function CreateEdition(entity As TEntity, mode As ModeEdition) As IEditHisto

        ''' <summary>The history with a new follow-up for a reminder.</summary>
        Protected MustOverride Function CreateEditionRelance(edit As IEditHisto, suiviReponse As Boolean) As IEditHisto

        ''' <summary>The entity that a history is about.</summary>
        Protected MustOverride Function LoadEntity(edit As IEditHisto) As TEntity

        Public Function Imprimer(entity As TEntity, mode As ModeEdition) As Boolean
            If Not ImprimerDocuments(entity) Then Return False
            If ComportementSuivi = SuiviBehaviour.Aucun Then Return True
            Return CreateEdition(entity, mode).SaveToDatabase()
        End Function

        Public Function ImprimerRelance(edit As IEditHisto) As Boolean
            If Not ImprimerDocuments(LoadEntity(edit)) Then Return False
            Return CreateEditionRelance(edit, ComportementSuivi = SuiviBehaviour.SuiviReponse).SaveToDatabase()
        End Function

        ''' <summary>Prints the documents of a history again, recording nothing.</summary>
        Public Function Reediter(edit As IEditHisto) As Boolean
            Return ImprimerDocuments(LoadEntity(edit))
        End Function

    End Class

    ''' <summary>
    ''' A mailing: its items (added, removed, searched by the derived mailing), their selection, and
    ''' the printing of the selected ones through its groups of documents.
    ''' </summary>
    Public MustInherit Class BasePublipostage(Of T As BaseEntity)
        Implements IBasePublipostage

        Private _Modele As BaseModeleEdition

        Protected Sub New(services As IServiceProvider, annee As Annee)
            Me.Services = services
            Me.Annee = annee
        End Sub

        Public ReadOnly Property Services As IServiceProvider

        Public ReadOnly Property Annee As Annee Implements IBasePublipostage.Annee

        Protected ReadOnly Property GroupesDocuments As New List(Of BaseOfficeGroupeDocument(Of T))

        ''' <summary>The template loaded; its id is given to every group of documents.</summary>
        Public Property Modele As BaseModeleEdition Implements IBasePublipostage.Modele
            Get
                Return _Modele
            End Get
            Set(value As BaseModeleEdition)
                _Modele = value
                For Each groupe As BaseOfficeGroupeDocument(Of T) In GroupesDocuments
                    groupe.CodeModele = If(value Is Nothing, 0, value.Id)
                Next
            End Set
        End Property

        Public ReadOnly Property Items As New PublipostageItemCollection(Of T)

        Private ReadOnly Property UntypedItems As IEntityCollection Implements IBasePublipostage.Items
            Get
                Return Items
            End Get
        End Property

        ''' <summary>The histories to remind (see IEditionRelance).</summary>
        Public Property RelanceItems As IEntityCollection Implements IBasePublipostage.RelanceItems

        ''' <summary>The editions awaiting a reply (see ISuiviReponse).</summary>
        Public Property AttenteReponseItems As IEntityCollection Implements IBasePublipostage.AttenteReponseItems

        Public Sub SelectAll() Implements IBasePublipostage.SelectAll
            SetSelected(True)
        End Sub

        Public Sub SelectNone() Implements IBasePublipostage.SelectNone
            SetSelected(False)
        End Sub

        Private Sub SetSelected(value As Boolean)
            For Each liste As IEntityCollection In {Items, RelanceItems, AttenteReponseItems}
                If liste Is Nothing Then Continue For
                For Each item As BaseEntity In liste
                    item.Selected = value
                Next
            Next
        End Sub

        ''' <summary>Prints the documents of each selected item; gives the number of items printed.</summary>
        Public Function Imprimer(mode As ModeEdition) As Integer Implements IBasePublipostage.Imprimer
            Dim nb As Integer = 0
            For Each item As T In Items.Where(Function(i) i.Selected).ToList()
                If GroupesDocuments.All(Function(g) g.Imprimer(item, mode)) Then nb += 1
            Next
            Return nb
        End Function

        ''' <summary>Prints a reminder of each selected history to remind; gives the number printed.</summary>
        Public Function ImprimerRelances() As Integer Implements IBasePublipostage.ImprimerRelances
            Dim nb As Integer = 0
            If RelanceItems Is Nothing Then Return nb
            For Each edit As IEditHisto In RelanceItems.Cast(Of BaseEntity)().Where(Function(i) i.Selected).ToList()
                If GroupesDocuments.All(Function(g) g.ImprimerRelance(edit)) Then nb += 1
            Next
            Return nb
        End Function

        Public Function Reediter(editView As IEditHistoView) As Boolean Implements IBasePublipostage.Reediter
            ArgumentNullException.ThrowIfNull(editView)
            Return GroupesDocuments.All(Function(g) g.Reediter(editView.EditionHistorisee))
        End Function

    End Class

    ''' <summary>A screen worker that shows the items of a mailing.</summary>
    Public Interface IBasePublipostageUIWorker
        ReadOnly Property Items As IEntityCollection
    End Interface

    ''' <summary>
    ''' Back-end of the mailing screens: loads a mailing (by its type, or from a template) for a
    ''' year, shows its lists, selects, re-edits.
    ''' </summary>
    Public MustInherit Class BasePublipostageUIWorker

        Protected Sub New(services As IServiceProvider)
            Me.Services = services
        End Sub

        Protected ReadOnly Property Services As IServiceProvider

        Protected ReadOnly Property InternalPublipostage As IBasePublipostage

        ''' <summary>Creates the mailing through its New(IServiceProvider, Annee).</summary>
        Protected Sub InternalLoadPublipostage(typePublipostage As Type, an As Annee)
            ArgumentNullException.ThrowIfNull(typePublipostage)
            _InternalPublipostage = CType(Activator.CreateInstance(typePublipostage, Services, an), IBasePublipostage)
        End Sub

        Protected Sub InternalLoadPublipostage(modele As BaseModeleEdition, an As Annee)
            ArgumentNullException.ThrowIfNull(modele)
            InternalLoadPublipostage(modele.TypePublipostage, an)
            _InternalPublipostage.Modele = modele
        End Sub

        Protected Sub InternalResetPublipostage()
            _InternalPublipostage = Nothing
        End Sub

        Protected ReadOnly Property InternalUntypedItems As IEntityCollection
            Get
                Return _InternalPublipostage?.Items
            End Get
        End Property

        Protected ReadOnly Property InternalRelanceItems As IEntityCollection
            Get
                Return _InternalPublipostage?.RelanceItems
            End Get
        End Property

        Protected ReadOnly Property InternalAttenteReponseItems As IEntityCollection
            Get
                Return _InternalPublipostage?.AttenteReponseItems
            End Get
        End Property

        Protected Sub InternalSelectAll()
            _InternalPublipostage.SelectAll()
        End Sub

        Protected Sub InternalSelectNone()
            _InternalPublipostage.SelectNone()
        End Sub

        Protected Sub InternalReedition(editView As IEditHistoView)
            _InternalPublipostage.Reediter(editView)
        End Sub

    End Class

End Namespace
