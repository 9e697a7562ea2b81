' Maps each TypeSubventionFam value to the French label shown to users, through one shared
' function on a class that cannot be instantiated.
Namespace Facturation.Objets.Extractions

    Public NotInheritable Class TypeSubventionFamConverter

        ' ------------------------------------------------------------------------
        '   Constructeur privés.
        '       =>  Empêche d'instancier la classe.
        ' ------------------------------------------------------------------------
#Region " Constructeur privé "

        ''' <summary>
        ''' Private and empty, so the class is used only through its shared member.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

        ' ------------------------------------------------------------------------
        '   Méthode(s) public(s).
        '       => Méthode de conversion en libellé.
        ' ------------------------------------------------------------------------
#Region " Méthode(s) Public(s) "

        ''' <summary>
        ''' A pure lookup with no state: each of the five named values gets a fixed label, e.g.
        ''' PlaineMontagne gives the combined plain-plus-mountain label.
        ''' </summary>
        Public Shared Function ToLibelle(subv As TypeSubventionFam) As String

            Select Case subv

                Case TypeSubventionFam.Aucun
                    Return "Pas de subvention"

                Case TypeSubventionFam.Plaine
                    Return "Subv. FAM (Plaine)"

                Case TypeSubventionFam.Montagne
                    Return "Subv. FAM (Montagne)"

                Case TypeSubventionFam.PlaineMontagne
                    Return "Subv. FAM (Plaine + Montagne)"

                Case TypeSubventionFam.NonDefini
                    Return "Non défini"


                ' Any other value, such as an integer cast into the enum, yields the marker string
                ' instead of throwing.
                Case Else
                    Return "## ERROR ##"

            End Select

        End Function

#End Region

    End Class

End Namespace
