' Stand-in for the GallaTor framework (GallaTor.Office.Interop.WordDocument), outside code that no
' registry serves, written from its callers. Word is a host program and is not here: the document
' keeps the form fields and the named tables written to it (rows and columns 1-based, row 1 being
' the header) and, when printed, writes them to a text file. A table named for the first time stands
' for the template's table: a header row and one empty row.

Namespace GallaTor.Office.Interop

    Public Class WordDocument

        Public ReadOnly Property FormFields As New Dictionary(Of String, String)
        Public ReadOnly Property Tableaux As New Dictionary(Of String, List(Of List(Of String)))

        Public Sub FormFieldSetValue(name As String, value As String)
            Me.FormFields(name) = value
        End Sub

        ''' <summary>Rows of a table (index 0 = row 1).</summary>
        Public Function Tableau(name As String) As List(Of List(Of String))
            If Not Me.Tableaux.ContainsKey(name) Then Me.Tableaux(name) = New List(Of List(Of String)) From {New List(Of String), New List(Of String)}
            Return Me.Tableaux(name)
        End Function

        Public Function TableauNombreLignes(name As String) As Integer
            Return Me.Tableau(name).Count
        End Function

        Public Sub TableauAjouterLignesDessous(name As String, afterRow As Integer, count As Integer)
            For i As Integer = 1 To count
                Me.Tableau(name).Insert(afterRow, New List(Of String))
            Next
        End Sub

        Public Sub TableauSetValeurCellule(name As String, row As Integer, col As Integer, value As String)
            Dim ligne As List(Of String) = Me.Tableau(name)(row - 1)
            While ligne.Count < col
                ligne.Add(String.Empty)
            End While
            ligne(col - 1) = value
        End Sub

        Public Sub TableauSupprimeLigne(name As String, row As Integer)
            Me.Tableau(name).RemoveAt(row - 1)
        End Sub

        Public Sub TableauEffaceContenuLigne(name As String, row As Integer)
            Me.Tableau(name)(row - 1).Clear()
        End Sub

        ''' <summary>Writes the fields ("name: value") and the tables (one line per row, cells tab-separated) to the file.</summary>
        Public Sub PrintOut(fichier As String)
            Dim lignes As New List(Of String)
            For Each f In Me.FormFields
                lignes.Add(f.Key & ": " & f.Value)
            Next
            For Each t In Me.Tableaux
                lignes.Add("[" & t.Key & "]")
                lignes.AddRange(t.Value.Select(Function(l) String.Join(vbTab, l)))
            Next
            IO.File.WriteAllLines(fichier, lignes)
        End Sub

    End Class

End Namespace
