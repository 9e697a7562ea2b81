Namespace Core.UI

    ''' <summary>
    ''' Numbers of the application's icons in the image lists, after GallaTor's BasicIcons.
    ''' </summary>
    Public NotInheritable Class LordarenIcons
        Public Const Enveloppe As Integer = 100
        Public Const Etoile As Integer = 101
        Public Const Telephone As Integer = 102
        Public Const LogoCA As Integer = 103
        Public Const Ignorer As Integer = 104
        Public Const Bovins As Integer = 105
        Public Const Ovins As Integer = 106
        Public Const Caprins As Integer = 107
        Public Const Porcins As Integer = 108
        Public Const Volailles As Integer = 109
    End Class

End Namespace
