' Stand-in for the GallaTor framework (GallaTor.UI.Core), outside code that no registry serves:
' only the members that src/ calls, written from its callers.

Namespace GallaTor.UI.Core

    ''' <summary>Avancement d'un traitement long, remis à un IProgress : position sur un total, et l'élément traité.</summary>
    Public Class ProgressInfo

        Public Sub New(valeur As Integer, maximum As Integer, texte As String)
            Me.Valeur = valeur
            Me.Maximum = maximum
            Me.Texte = texte
        End Sub

        ''' <summary>Position de l'élément traité (1 pour le premier).</summary>
        Public ReadOnly Property Valeur As Integer
        Public ReadOnly Property Maximum As Integer
        Public ReadOnly Property Texte As String

    End Class

End Namespace
