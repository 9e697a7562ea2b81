Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Editions

Namespace Elevage.Editions

    ''' <summary>
    ''' Collection non-persistante de ModèleEdition.
    ''' ModèleEdition prédéfinissant les paramètrage d'un document type.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class ElevageModeleEditionCollection

        Inherits BaseModeleEditionCollection(Of ElevageModeleEdition)

#Region " Constructeurs "

        Public Sub New()

            MyBase.New()
        End Sub

        ''' <summary>
        ''' Both constructors pass straight to the base class, which holds the templates. This class
        ''' only fixes the element type.
        ''' </summary>
        Public Sub New(ByVal queryResult As IEnumerable(Of ElevageModeleEdition))

            MyBase.New(queryResult)
        End Sub

#End Region

    End Class

End Namespace
