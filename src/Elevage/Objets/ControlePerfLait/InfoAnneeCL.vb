' Holds one kind of yearly information as text: one value per month plus a yearly value, keyed by
' NomMois in a private dictionary. The month properties read that dictionary and fall back to an
' empty string when a month is absent, and InfoAnnee reads the NomMois.Toutes entry. Entries can
' only be added from inside the class, as LoadJoursOuvres does with monthly working-day counts and
' their total. The fast serializer writes and reads type, year and dictionary in one fixed order.
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports System.Runtime.Serialization
Namespace Elevage.Objets.ControlePerfLait
<Serializable()> _
Public NotInheritable Class InfoAnneeCL
	Inherits BaseEntity
	Implements ICopyable(Of InfoAnneeCL)

	''' <summary>
	''' A named dictionary type, so it can carry the Serializable attribute and declare the
	''' deserialization constructor that the Dictionary base needs.
	''' </summary>
	<Serializable()> _
	Private NotInheritable Class InfoMensuelleCLDictionary
		Inherits Dictionary(Of NomMois, String)

		Public Sub New()
			MyBase.New()
		End Sub

		Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
			MyBase.New(info, context)
		End Sub

	End Class

#Region " Attributs "
	Private _TypeInfo As String
	Private _Annee As Annee
	Private _DetailMois As InfoMensuelleCLDictionary
#End Region

#Region " Constructeur "

	''' <summary>
	''' Both arguments are required. The detail dictionary starts empty, so every month property
	''' returns an empty string until entries are added.
	''' </summary>
	Public Sub New(ByVal typeInfo As String, ByVal an As Annee)
		If typeInfo Is Nothing Then Throw New ArgumentNullException("typeInfo")
		If an Is Nothing Then Throw New ArgumentNullException("an")
		_TypeInfo = typeInfo
		_Annee = an
		_DetailMois = New InfoMensuelleCLDictionary()
	End Sub

	Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
		MyBase.New(info, context)
	End Sub

#End Region

#Region " Methodes "

	<Security.SecurityCritical()>
	Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
		MyBase.GetObjectData(info, context)
	End Sub

	''' <summary>
	''' Fields are written after the base data in the order type, year, dictionary, and
	''' InternalDeserializeOwnedData must read them in exactly that order.
	''' </summary>
	Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As GallaTor.FastSerializer.SerializationWriter, ByVal context As Object)
		If writer Is Nothing Then Throw New ArgumentNullException("writer")
		MyBase.InternalSerializeOwnedData(writer, context)
		With writer
			.WriteOptimized(Me._TypeInfo)
			.WriteObject(Me._Annee)
			.WriteObject(Me._DetailMois)
		End With
	End Sub

	''' <summary>
	''' Mirrors the write order. Changing one side without the other would put the values into the
	''' wrong fields.
	''' </summary>
	Protected Overrides Sub InternalDeserializeOwnedData(ByVal reader As GallaTor.FastSerializer.SerializationReader, ByVal context As Object)
		If reader Is Nothing Then Throw New ArgumentNullException("reader")
		MyBase.InternalDeserializeOwnedData(reader, context)
		With reader
			Me._TypeInfo = .ReadOptimizedString()
			Me._Annee = CType(.ReadObject(), Annee)
			Me._DetailMois = CType(.ReadObject(), InfoMensuelleCLDictionary)
		End With
	End Sub

	''' <summary>
	''' Typed copy built on CopyCore that hides the base Copy.
	''' </summary>
	Public Shadows Function Copy() As InfoAnneeCL Implements ICopyable(Of InfoAnneeCL).Copy
		Return CType(Me.CopyCore, InfoAnneeCL)
	End Function

#End Region

#Region " Propietes "

	''' <summary>
	''' Joins the information type and the year number with a hyphen, using the invariant culture.
	''' For example, type X in year N gives "X-N".
	''' </summary>
	Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
		Get
			Return "{0}-{1}".ToFormatInvariant(Me._TypeInfo, Me._Annee.AnneeNumber)
		End Get
	End Property

	Public Overrides ReadOnly Property TypeEntiteMetier() As String
		Get
			Return "Info Annee CL"
		End Get
	End Property

	Public ReadOnly Property TypeInformation() As String
		Get
			Return Me._TypeInfo
		End Get
	End Property

	Public ReadOnly Property Annee() As Annee
		Get
			Return Me._Annee
		End Get
	End Property

	''' <summary>
	''' Private accessor, so only code inside this class, such as LoadJoursOuvres, can add entries.
	''' </summary>
	Private ReadOnly Property InternalDetailMois() As InfoMensuelleCLDictionary
		Get
			Return Me._DetailMois
		End Get
	End Property

	''' <summary>
	''' Each month property follows this pattern: an absent month returns String.Empty instead of
	''' throwing KeyNotFoundException.
	''' </summary>
	Public ReadOnly Property Janvier() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Janvier) Then Return String.Empty
			Return Me._DetailMois(NomMois.Janvier)
		End Get
	End Property

	Public ReadOnly Property Fevrier() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Fevrier) Then Return String.Empty
			Return Me._DetailMois(NomMois.Fevrier)
		End Get
	End Property

	Public ReadOnly Property Mars() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Mars) Then Return String.Empty
			Return Me._DetailMois(NomMois.Mars)
		End Get
	End Property

	Public ReadOnly Property Avril() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Avril) Then Return String.Empty
			Return Me._DetailMois(NomMois.Avril)
		End Get
	End Property

	Public ReadOnly Property Mai() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Mai) Then Return String.Empty
			Return Me._DetailMois(NomMois.Mai)
		End Get
	End Property

	Public ReadOnly Property Juin() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Juin) Then Return String.Empty
			Return Me._DetailMois(NomMois.Juin)
		End Get
	End Property

	Public ReadOnly Property Juillet() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Juillet) Then Return String.Empty
			Return Me._DetailMois(NomMois.Juillet)
		End Get
	End Property

	Public ReadOnly Property Aout() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Aout) Then Return String.Empty
			Return Me._DetailMois(NomMois.Aout)
		End Get
	End Property

	Public ReadOnly Property Septembre() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Septembre) Then Return String.Empty
			Return Me._DetailMois(NomMois.Septembre)
		End Get
	End Property

	Public ReadOnly Property Octobre() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Octobre) Then Return String.Empty
			Return Me._DetailMois(NomMois.Octobre)
		End Get
	End Property

	Public ReadOnly Property Novembre() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Novembre) Then Return String.Empty
			Return Me._DetailMois(NomMois.Novembre)
		End Get
	End Property

	Public ReadOnly Property Decembre() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Decembre) Then Return String.Empty
			Return Me._DetailMois(NomMois.Decembre)
		End Get
	End Property

	''' <summary>
	''' The yearly value is stored under NomMois.Toutes, and is empty when absent.
	''' </summary>
	Public ReadOnly Property InfoAnnee() As String
		Get
			If Not Me._DetailMois.ContainsKey(NomMois.Toutes) Then Return String.Empty
			Return Me._DetailMois(NomMois.Toutes)
		End Get
	End Property

#End Region

#Region " Shared Propietes "

	''' <summary>
	''' Stores the working-day count of each of months 1 to 12 as an invariant-culture string, and
	''' stores their sum under NomMois.Toutes. For example, if every month had 21 working days, each
	''' month reads "21" and InfoAnnee reads "252". A null typeInfo or year is rejected by the
	''' constructor before any month is built.
	''' </summary>
	Public Shared Function LoadJoursOuvres(ByVal typeInfo As String, ByVal an As Annee) As InfoAnneeCL
		Dim result As New InfoAnneeCL(typeInfo, an)
		Dim nbJoursAn As Integer = 0
		For cpMois As Integer = 1 To 12
			Dim mois As New GallaTor.Objets.References.Mois(an.AnneeNumber, cpMois)
			' Each month is added once. Dictionary.Add would throw if the same key came twice.
			result.InternalDetailMois.Add(mois.NumeroMois, mois.NombreJoursOuvres.ToNumberInvariantString)
			nbJoursAn += mois.NombreJoursOuvres
		Next
		result.InternalDetailMois.Add(NomMois.Toutes, nbJoursAn.ToNumberInvariantString)
		Return result
	End Function

#End Region

End Class

End Namespace
