Namespace Elevage.Objets.OpCom
''' <summary>
''' Thrown when a movement's day does not fall within its file's week. InnerLoad catches it, with
''' the exceptions of a malformed line, to mark a file EnErreur.
''' </summary>
<Serializable()> _
Public Class OpComImportException
    Inherits Exception
    Public Sub New()
    End Sub

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Deserialization constructor required for a serializable exception.
    ''' </summary>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
End Namespace
