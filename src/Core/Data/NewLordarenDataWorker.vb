Imports GallaTor.Data.SqlServer

Namespace Core.Data

    ''' <summary>
    ''' Worker of the Lordaren databases.
    ''' </summary>
    Public Class NewLordarenDataWorker
        Inherits SqlServerWorker

        Public Sub New(connectionString As String)
            MyBase.New(connectionString)
        End Sub

    End Class

End Namespace
