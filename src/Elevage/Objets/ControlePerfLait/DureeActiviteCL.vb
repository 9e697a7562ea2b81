' Represents a per-day working time built on Duree. It adds hour and minute totals, a full-format
' label and typed arithmetic. Constructors accept a TimeSpan, a minute count, or day, hour, minute
' and second parts. The + and - operators build a new instance from the left operand's Value.
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports System.Runtime.Serialization
Namespace Elevage.Objets.ControlePerfLait
''' <summary>
''' Temps de travail par jour
''' </summary>
<Serializable()> _
Public NotInheritable Class DureeActiviteCL
    Inherits Duree
    Implements ICopyable(Of DureeActiviteCL)

#Region " Constructeur "

    Public Sub New(ByVal tSpan As TimeSpan)
        MyBase.New(tSpan)
    End Sub

    ''' <summary>
    ''' The Int16 minute count is widened to Integer before it is passed to the base as minutes.
    ''' </summary>
    Public Sub New(ByVal nbMinutes As Int16)
        MyBase.New(0, 0, CInt(nbMinutes), 0)
    End Sub

    Public Sub New(ByVal nbMinutes As Integer)
        MyBase.New(0, 0, nbMinutes, 0)
    End Sub

    Public Sub New(ByVal jours As Integer, ByVal heures As Integer, ByVal minutes As Integer, ByVal secondes As Integer)
        MyBase.New(jours, heures, minutes, secondes)
    End Sub

    Private Sub New(ByVal serializationInfo As SerializationInfo, ByVal streamingContext As StreamingContext)
        MyBase.New(serializationInfo, streamingContext)
    End Sub

#End Region

#Region " Destructeur "
#End Region

#Region " Methodes "

    ''' <summary>
    ''' Shows the complete-format label instead of the base text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.LibelleDuree
    End Function

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

    ''' <summary>
    ''' Shadows hides the base Copy with a typed version, and the CopyCore result is cast to
    ''' DureeActiviteCL.
    ''' </summary>
    Public Shadows Function Copy() As DureeActiviteCL Implements ICopyable(Of DureeActiviteCL).Copy
        Return CType(Me.CopyCore, DureeActiviteCL)
    End Function

#End Region

#Region " Propietes "

    Public ReadOnly Property LibelleDuree() As String
        Get
            Return MyBase.GetLibelle(FormatDuree.Complet)
        End Get
    End Property

    ''' <summary>
    ''' Days count as 24 hours, and minutes and seconds are left out. For example, 1 day 2 hours 30
    ''' minutes gives 26.
    ''' </summary>
    Public ReadOnly Property TotalHeures() As Integer
        Get
            Return (Me.Jours * 24) + Me.Heures
        End Get
    End Property

    ''' <summary>
    ''' Built on TotalHeures, so seconds are dropped. For example, 1 day 2 hours 30 minutes gives 26
    ''' × 60 + 30 = 1590.
    ''' </summary>
    Public ReadOnly Property TotalMinutes() As Integer
        Get
            Return (Me.TotalHeures * 60) + Me.Minutes
        End Get
    End Property

#End Region

#Region " Operator "

    Public Overloads Sub Add(ByVal dur As DureeActiviteCL)
        MyBase.Add(dur)
    End Sub

	Public Overloads Sub Subtract(ByVal dur As DureeActiviteCL)
		MyBase.Subtract(dur)
	End Sub

	''' <summary>
	''' A Nothing left operand gives Nothing. A Nothing right operand gives a new instance holding
	''' the left value. Otherwise the right duration is added to a new instance built from
	''' dur1.Value, so Add acts on that new instance.
	''' </summary>
	Public Overloads Shared Operator +(ByVal dur1 As DureeActiviteCL, ByVal dur2 As DureeActiviteCL) As DureeActiviteCL
		'Si un ou les deux operandes sont Nothing -> renvoyer Nothing
		If dur1 Is Nothing Then Return Nothing
		If dur2 Is Nothing Then Return New DureeActiviteCL(dur1.Value)
		Dim result As New DureeActiviteCL(dur1.Value)
		result.Add(dur2)
		Return result
	End Operator

	''' <summary>
	''' Handles Nothing the same way as +, and subtracts the right duration from a new instance
	''' built from dur1.Value.
	''' </summary>
	Public Overloads Shared Operator -(ByVal dur1 As DureeActiviteCL, ByVal dur2 As DureeActiviteCL) As DureeActiviteCL
		'Si un ou les deux operandes sont Nothing -> renvoyer Nothing
		If dur1 Is Nothing Then Return Nothing
		If dur2 Is Nothing Then Return New DureeActiviteCL(dur1.Value)
		Dim result As New DureeActiviteCL(dur1.Value)
		result.Subtract(dur2)
		Return result
	End Operator

#End Region

End Class


End Namespace
