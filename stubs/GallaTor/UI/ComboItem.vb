' Stand-in for the GallaTor framework (GallaTor.UI.Core: combo box items), outside code that no
' registry serves: only the members that src/ calls, written from its callers.

Namespace GallaTor.UI.Core

    ''' <summary>An entry of a combo box: the value kept and the text shown.</summary>
    Public Class ComboItem(Of TId, TDesc)

        Public Sub New(id As TId, description As TDesc)
            Me.Id = id
            Me.Description = description
        End Sub

        Public ReadOnly Property Id As TId
        Public ReadOnly Property Description As TDesc

        Public Overrides Function ToString() As String
            Return If(Description Is Nothing, String.Empty, Description.ToString())
        End Function

    End Class

    ''' <summary>The entries of a combo box, in the order added or sorted by text.</summary>
    Public Class ComboItemCollection(Of TId, TDesc, TItem As ComboItem(Of TId, TDesc))
        Inherits ObjectModel.Collection(Of TItem)

        Public Sub New(triee As Boolean)
            Me.Triee = triee
        End Sub

        Public ReadOnly Property Triee As Boolean

        Protected Overrides Sub InsertItem(index As Integer, item As TItem)
            If Triee Then index = Items.TakeWhile(Function(i) Comparer(Of TDesc).Default.Compare(i.Description, item.Description) <= 0).Count()
            MyBase.InsertItem(index, item)
        End Sub

    End Class

End Namespace
