' Stand-in for the GallaTor framework (GallaTor.Objets.References), outside code that no registry
' serves: a coded reference value (code and label), written from its callers in src/.

Namespace GallaTor.Objets.References

    ''' <summary>Valeur de référence : un code et son libellé.</summary>
    <Serializable()>
    Public Class BaseRefDivers

        Public Sub New(valRef As String, libRef As String)
            Me.ValRef = valRef
            Me.LibRef = libRef
        End Sub

        Public ReadOnly Property ValRef As String
        Public ReadOnly Property LibRef As String

        Public Overrides Function ToString() As String
            Return LibRef
        End Function

    End Class

End Namespace
