Namespace Core

    ''' <summary>
    ''' Base of the Excel files built from a template: the templates are in the folder Modeles shipped
    ''' beside the library.
    ''' </summary>
    Public MustInherit Class LordarenExcelWorkbook

        Protected Sub New(services As IServiceProvider)
            Me.Services = services
        End Sub

        Public ReadOnly Property Services As IServiceProvider

        ''' <summary>Folder of the templates.</summary>
        Public ReadOnly Property ModeleDirectory As IO.DirectoryInfo
            Get
                Return New IO.DirectoryInfo(IO.Path.Combine(AppContext.BaseDirectory, "Modeles"))
            End Get
        End Property

    End Class

End Namespace
