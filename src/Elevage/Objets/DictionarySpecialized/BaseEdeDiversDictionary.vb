' Serves as the base for dictionaries of RefEdeDivers reference values selected by one code and
' keyed by each item's ValRef. The code is fixed at construction and fills the dictionary at once.
' It is carried through serialization under the name "Code" and reused by ReloadFromDatabase to
' refill the same instance.
#Region " Option(s) "

Option Explicit On
Option Infer Off
Option Strict On

#End Region

#Region " Imports "

Imports System.Runtime.Serialization
Imports Lordaren.Elevage.Objets.References

#End Region

Namespace Elevage.Objets.DictionarySpecialized

#Region " Classe BaseEdeDiversDictionary "

    <Serializable>
    Public MustInherit Class BaseEdeDiversDictionary
        Inherits Dictionary(Of String, RefEdeDivers)

#Region " Constructeur(s) "

        Private ReadOnly _Code As String
        
        Protected Sub New(ByVal code As String)
            Call MyBase.New()
            Me._Code = code
            ' Add raises ArgumentException if two loaded items share a ValRef.
            For Each item As RefEdeDivers In RefEdeDiversCollection.Load(Me._Code)
                Call Me.Add(item.ValRef, item)
            Next
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Call MyBase.New(info, context)
            Me._Code = info.GetString("Code")
        End Sub

#End Region

#Region " Serialisation "

        <Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Call MyBase.GetObjectData(info, context)
            Call info.AddValue("Code", Me._Code)
        End Sub

#End Region

#Region " Gestion "

        Public Sub ReloadFromDatabase()
            ' The dictionary is cleared before the reload, so a reader running at the same time
            ' can find it empty or partly filled; no lock is taken here.
            Call Me.Clear()
            For Each item As RefEdeDivers In RefEdeDiversCollection.Load(Me._Code)
                Call Me.Add(item.ValRef, item)
            Next
        End Sub

#End Region

    End Class

#End Region

End Namespace
