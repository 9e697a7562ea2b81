' Stand-in for the GallaTor framework (GallaTor.UI.Core), outside code that no registry serves:
' the grid sort marks and the base icon numbers that src/ uses, written from its callers.

Namespace GallaTor.UI.Core

    ''' <summary>How a grid column is sorted.</summary>
    Public Enum SortType
        Text
        Icon
    End Enum

    ''' <summary>Marks a displayed property as sorted on another property.</summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class SortTypeAttribute
        Inherits Attribute

        Public Sub New(type As SortType, propertyName As String)
            Me.Type = type
            Me.PropertyName = propertyName
        End Sub

        Public ReadOnly Property Type As SortType
        Public ReadOnly Property PropertyName As String

    End Class

    ''' <summary>Numbers of the framework's own icons in the image lists.</summary>
    Public NotInheritable Class BasicIcons
        Public Const NoIcon As Integer = 0
        Public Const Ok As Integer = 1
    End Class

End Namespace
