Imports GallaTor.Data.Common

Namespace Data

    ''' <summary>
    ''' Worker of the files read through OLE DB (Excel sheets); the caller sets the connection.
    ''' </summary>
    Public NotInheritable Class MiscOleDBDataWorker
        Inherits OleDBWorker

        Private Sub New()
        End Sub

        Public Shared Function NewInstance() As MiscOleDBDataWorker
            Return New MiscOleDBDataWorker()
        End Function

    End Class

End Namespace
