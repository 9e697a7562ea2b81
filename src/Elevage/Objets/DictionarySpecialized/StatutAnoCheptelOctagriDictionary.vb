' Provides one shared dictionary of the RefEdeDivers values under code "STANCH", keyed by ValRef.
' NewInstance builds it on the first call and returns that same instance afterwards. The
' constructors are private, so NewInstance is the only way to obtain it.
#Region " Option(s) "

Option Explicit On
Option Infer Off
Option Strict On

#End Region

#Region " Imports "

Imports System.Runtime.Serialization
Imports Lordaren.Elevage.Objets.Arsoe

#End Region

Namespace Elevage.Objets.DictionarySpecialized

#Region " Classe StatutAnoCheptelOctagriDictionary "

    <Serializable>
    Public NotInheritable Class StatutAnoCheptelOctagriDictionary
        Inherits BaseEdeDiversDictionary

#Region " Constructeur "

        Private Sub New()
            Call MyBase.New("STANCH")
        End Sub

        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Call MyBase.New(info, context)
        End Sub

        Public Shared Function NewInstance() As StatutAnoCheptelOctagriDictionary
            ' Loading happens inside the lock, so two first callers on different threads get one
            ' instance and one database read.
            SyncLock _Mylock
                If _Instance Is Nothing Then
                    _Instance = New StatutAnoCheptelOctagriDictionary()
                End If
                Return _Instance
            End SyncLock
        End Function
        
        Private Shared _Instance As StatutAnoCheptelOctagriDictionary
        Private Shared ReadOnly _Mylock As New Object()

#End Region

    End Class

#End Region

End Namespace
