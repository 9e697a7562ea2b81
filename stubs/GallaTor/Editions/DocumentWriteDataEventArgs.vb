' Stand-in for the GallaTor framework (GallaTor.Objets.Editions), outside code that no registry
' serves, written from its callers: the data of one entity written into a document (an office
' document, or an état through EtatWriteDataEventArgs).

Imports GallaTor.Objets.Core

Namespace GallaTor.Objets.Editions

    Public Class DocumentWriteDataEventArgs(Of T As BaseEntity, TDoc)
        Inherits EventArgs

        Public Sub New(dataEntity As T, document As TDoc)
            Me.DataEntity = dataEntity
            Me.Document = document
        End Sub

        Public ReadOnly Property DataEntity As T
        Public ReadOnly Property Document As TDoc
        ''' <summary>Set to skip the printing of this entity.</summary>
        Public Property Cancel As Boolean
        Public Property Handled As Boolean
    End Class

End Namespace
