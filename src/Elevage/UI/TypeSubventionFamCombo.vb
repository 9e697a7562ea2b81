' Pairs each TypeSubventionFam value with its display text as a combo item, and gives a matching
' collection whose Add builds that item from an id and a description, so callers never construct
' TypeSubventionFamComboItem themselves.
Imports GallaTor.UI.Core
Imports Lordaren.Facturation.Objets.Extractions

Namespace Elevage.UI
        Public NotInheritable Class TypeSubventionFamComboItem
                Inherits ComboItem(Of TypeSubventionFam, String)

                Public Sub New(ByVal id As TypeSubventionFam, ByVal description As String)
                        MyBase.New(id, description)
                End Sub

        End Class

        Public NotInheritable Class TypeSubventionFamComboItemCollection
                Inherits ComboItemCollection(Of TypeSubventionFam, String, TypeSubventionFamComboItem)

                Public Sub New()
                        ' The False flag is handed unchanged to the base collection constructor,
                        ' which decides what it controls.
                        MyBase.New(False)
                End Sub

                Public Overloads Sub Add(ByVal id As TypeSubventionFam, ByVal description As String)
                        MyBase.Add(New TypeSubventionFamComboItem(id, description))
                End Sub

        End Class

End Namespace
