Imports GallaTor.Data
Imports GallaTor.UI.Core

Namespace Facturation.Process.Extractions

  '''<summary>
  '''  Base des extractions de cotisations : état, progression et curseur de l'écran parent.
  '''</summary>
  Public MustInherit Class BaseExtractCotisation
    Inherits BaseUIModel

    ''' <summary>
    ''' Each Parent-prefixed method forwards unchanged to the inherited BaseUIModel member of the
    ''' same name. This gives derived extractions one protected surface for the parent screen's
    ''' cursor, status line and progress bar.
    ''' </summary>
    Protected Sub ParentCursorSetHourglass()
      CursorSetHourglass()
    End Sub

    Protected Sub ParentCursorSetDefaut()
      CursorSetDefaut()
    End Sub

    Protected Sub ParentStatusSetInfo(icon As FormIcons, text As String)
      StatusSetInfo(icon, text)
    End Sub

    Protected Sub ParentStatusClearInfo()
      StatusClearInfo()
    End Sub

    ''' <summary>Efface l'état et la barre de progression.</summary>
    Protected Sub ParentResetAllStatusInfo()
      StatusClearInfo()
      ProgressBarReset()
    End Sub

    Protected Sub OnParentRequireProgressBarInitialize(e As ProgressBarInitializeEventArgs)
      ProgressBarInitialize(e.Maximum)
    End Sub

    Protected Sub ParentProgressBarSetValue(value As Integer)
      ProgressBarSetValue(value)
    End Sub

    Protected Sub ParentProgressBarReset()
      ProgressBarReset()
    End Sub

    ''' <summary>Reporte l'avancement d'un chargement sur la barre de progression.</summary>
    Protected Sub HandleBaseFormEvents(sender As Object, e As DataProcessingEventArgs)
      ' Fits EventHandler(Of DataProcessingEventArgs), so it can be connected to a worker's
      ' DataProcessing event. Args must match EventType, or the DirectCast throws. A load of 3
      ' rows sets the bar maximum to 3, then the values 1, 2 and 3, then resets the bar.
      Select Case e.EventType
        Case DataProcessingEventType.BeginLoad
          ProgressBarInitialize(DirectCast(e.Args, BeginLoadDataEventArgs).Total)
        Case DataProcessingEventType.LoadingData
          ProgressBarSetValue(DirectCast(e.Args, DataLoadingEventArgs).Done)
        Case DataProcessingEventType.EndLoad
          ProgressBarReset()
      End Select
    End Sub

  End Class

End Namespace
