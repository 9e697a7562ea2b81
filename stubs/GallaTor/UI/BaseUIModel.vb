' Stand-in for the GallaTor framework (GallaTor.UI.Core), outside code that no registry serves:
' the status bar, progress bar and cursor of a screen's back-end, written from its callers in src/.
' There is no screen here: the model keeps the state that a screen would show, and raises
' StateChanged on each change.

Namespace GallaTor.UI.Core

    ''' <summary>Icône de la barre d'état.</summary>
    Public Enum FormIcons
        Aucune
        Import
        Loupe
        Processing
        Disquette
    End Enum

    ''' <summary>Curseur de l'écran.</summary>
    Public Enum CursorType
        Defaut
        Hourglass
    End Enum

    ''' <summary>Demande d'initialisation de la barre de progression à un maximum.</summary>
    Public Class ProgressBarInitializeEventArgs
        Inherits EventArgs

        Public Sub New(maximum As Integer)
            Me.Maximum = maximum
        End Sub

        Public ReadOnly Property Maximum As Integer
    End Class

    ''' <summary>Back-end d'un écran : état, progression et curseur.</summary>
    Public MustInherit Class BaseUIModel

        Public Event StateChanged As EventHandler

        Public Property Cursor As CursorType
        Public Property StatusIcon As FormIcons
        Public Property StatusText As String = String.Empty
        Public Property ProgressMaximum As Integer
        Public Property ProgressValue As Integer

        Private Sub Change()
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        Protected Sub CursorSetHourglass()
            Cursor = CursorType.Hourglass
            Change()
        End Sub

        Protected Sub CursorSetDefaut()
            Cursor = CursorType.Defaut
            Change()
        End Sub

        Protected Sub StatusSetInfo(icon As FormIcons, text As String)
            StatusIcon = icon
            StatusText = text
            Change()
        End Sub

        Protected Sub StatusClearInfo()
            StatusSetInfo(FormIcons.Aucune, String.Empty)
        End Sub

        Protected Sub ProgressBarInitialize(maximum As Integer)
            ProgressMaximum = maximum
            ProgressValue = 0
            Change()
        End Sub

        Protected Sub ProgressBarSetValue(value As Integer)
            ProgressValue = Math.Min(value, ProgressMaximum)
            Change()
        End Sub

        Protected Sub ProgressBarReset()
            ProgressBarInitialize(0)
        End Sub

    End Class

End Namespace
