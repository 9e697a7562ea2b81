' Keyed collection of ElevageModeleEdition, built empty or from a sequence of models; all storage
' and lookup come from BaseModeleEditionDictionary.
Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.Editions
Imports System.Runtime.Serialization

Namespace Elevage.Editions

    <Serializable()>
    Public NotInheritable Class ElevageModeleEditionDictionary

        Inherits BaseModeleEditionDictionary(Of ElevageModeleEdition)

#Region " Constructeurs "

        Public Sub New()

            MyBase.New()
        End Sub

        Public Sub New(ByVal queryResult As IEnumerable(Of ElevageModeleEdition))

            MyBase.New(queryResult)
        End Sub

#End Region

#Region " SerializationSupport "

        ''' <summary>
        ''' Deserialization constructor; restoring the content is left entirely to the base class.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            MyBase.New(info, context)
        End Sub

#End Region

    End Class

End Namespace
