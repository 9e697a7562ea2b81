Namespace Octagri.Objets

    ''' <summary>
    ''' Enterprise of the Octagri accounting linked to a herd: its Octagri code and its id in Octagri.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class EntrepriseOctagri

        Public Sub New(codeOctagri As String, externalTableId As String)
            Me.CodeOctagri = codeOctagri
            Me.ExternalTableId = externalTableId
        End Sub

        Public ReadOnly Property CodeOctagri As String
        Public ReadOnly Property ExternalTableId As String

    End Class

End Namespace
