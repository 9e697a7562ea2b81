Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop

Namespace Core.Editions

    ''' <summary>
    ''' Word document printed once per entity: the derived document writes the entity's data into it
    ''' (OnDocumentBeginWriteData, which may cancel), it is printed, then its written data are reset.
    ''' </summary>
    ''' <typeparam name="TEntity">Type de l'objet source du document.</typeparam>
    Public MustInherit Class LordarenWordDocument(Of TEntity As BaseEntity)

        Protected Sub New(services As IServiceProvider, nombreExemplaires As Integer)
            Me.Services = services
            Me.NombreExemplaires = nombreExemplaires
        End Sub

        Public ReadOnly Property Services As IServiceProvider

        Public Property NombreExemplaires As Integer

        ''' <summary>Folder where the printed documents are written.</summary>
        Public Property DossierImpression As String = IO.Path.Combine(IO.Path.GetTempPath(), "Lordaren")

        ''' <summary>Prints the document of each entity; gives the files printed.</summary>
        Public Function Print(entites As IEnumerable(Of TEntity)) As List(Of String)
            Dim fichiers As New List(Of String)
            Dim doc As New WordDocument()
            IO.Directory.CreateDirectory(Me.DossierImpression)
            For Each entite As TEntity In entites
                Dim e As New DocumentWriteDataEventArgs(Of TEntity, WordDocument)(entite, doc)
                Me.OnDocumentBeginWriteData(e)
                If Not e.Cancel Then
                    For i As Integer = 1 To Math.Max(1, Me.NombreExemplaires)
                        Dim fichier As String = IO.Path.Combine(Me.DossierImpression, Me.GetType().Name & "-" & Guid.NewGuid().ToString("N") & ".txt")
                        doc.PrintOut(fichier)
                        fichiers.Add(fichier)
                    Next
                End If
                Me.OnDocumentResetWrittenData(e)
            Next
            Return fichiers
        End Function

        ''' <summary>Writes the entity's data into the document; set e.Cancel to skip its printing.</summary>
        Protected Overridable Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of TEntity, WordDocument))
        End Sub

        ''' <summary>Clears the data written for the last entity.</summary>
        Protected Overridable Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of TEntity, WordDocument))
        End Sub

    End Class

End Namespace
