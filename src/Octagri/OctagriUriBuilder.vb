Namespace Octagri

    ''' <summary>
    ''' Web addresses of the Octagri site.
    ''' </summary>
    Public NotInheritable Class OctagriUriBuilder

        Private Sub New()
        End Sub

        ''' <summary>Address of the Octagri site: the setting LORDAREN_OCTAGRI_URL, else the local one.</summary>
        Public Shared Property AdresseSite As New Uri(If(Environment.GetEnvironmentVariable("LORDAREN_OCTAGRI_URL"), "http://localhost/octagri/"))

        ''' <summary>Page of an enterprise from its Octagri id.</summary>
        Public Shared Function BuildEnterpriseUri(externalTableId As String) As Uri
            Return New Uri(AdresseSite, "entreprises/" & Uri.EscapeDataString(If(externalTableId, String.Empty)))
        End Function

    End Class

End Namespace
