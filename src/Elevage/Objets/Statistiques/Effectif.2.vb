Option Compare Binary
Option Explicit On
Option Infer Off
Option Strict On
Imports Lordaren.Core.Data
Imports Lordaren.Data
Imports GallaTor.Data
Imports GallaTor.Data.SqlServer
Imports GallaTor.DateAndTime
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.UI.Core
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.References
Imports System.Data
Imports Microsoft.Data.SqlClient
Imports System.Runtime.CompilerServices

Namespace Elevage.Objets.Statistiques

#Region " EffectifCollection (col_EFF_PAR_CATEGORIE) "

	''' <summary>
	''' Collection of Effectif rows for one herd, filled from stats.sp_getcol_EFF_PAR_CATEGORIE.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifCollection
		Inherits NewBaseEdeUpdatableDataEntityCollection(Of Effectif)

		Private Sub New()
			MyBase.New()
		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

#End Region

#Region " New / NewCollection "

		Public Shared Shadows Function NewInstance() As EffectifCollection
			Return New EffectifCollection()
		End Function

		Public Shared Shadows Function NewInstance(queryResult As IEnumerable(Of Effectif)) As EffectifCollection
			Dim myCol As EffectifCollection = EffectifCollection.NewInstance()
			myCol.InitializeCollection(queryResult)
			Return myCol
		End Function

#End Region

#Region " Load "

		''' <summary>
		''' Only the herd's NumeroCheptel is used for the query.
		''' </summary>
		Public Overloads Shared Function Load(chept As Cheptel) As EffectifCollection
			ArgumentNullException.ThrowIfNull(chept, NameOf(chept))
			Return InternalLoad(chept.NumeroCheptel, Nothing)
		End Function

		Public Overloads Shared Function Load(chept As Cheptel, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifCollection
			ArgumentNullException.ThrowIfNull(chept, NameOf(chept))
			Return InternalLoad(chept.NumeroCheptel, handler)
		End Function

		Public Overloads Shared Function Load(numeroCheptel As IdentifiantCheptel) As EffectifCollection
			ArgumentNullException.ThrowIfNull(numeroCheptel, NameOf(numeroCheptel))
			Return InternalLoad(numeroCheptel, Nothing)
		End Function

		Public Overloads Shared Function Load(numeroCheptel As IdentifiantCheptel, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifCollection
			ArgumentNullException.ThrowIfNull(numeroCheptel, NameOf(numeroCheptel))
			Return InternalLoad(numeroCheptel, handler)
		End Function

		''' <summary>
		''' Returns Nothing, not an empty collection, when the worker returns no table, so callers
		''' must test the result. Events are connected before the query so the handler sees its
		''' progress.
		''' </summary>
		Private Overloads Shared Function InternalLoad(numeroCheptel As IdentifiantCheptel, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifCollection

			Dim myWorker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
			Dim myCol As EffectifCollection = EffectifCollection.NewInstance()

			ConnectDataProcessingEvents(myCol, myWorker, handler)

			Dim myDT As DataTable = myWorker.GetDataTable(handler, CommandType.StoredProcedure, "stats.sp_getcol_EFF_PAR_CATEGORIE;",
				New SqlParameter("@NumCheptel", numeroCheptel.Numero))

			If myDT Is Nothing Then
				myCol = Nothing

			Else
				myCol.Fill(True, myDT)

			End If

			DisconnectDataProcessingEvents(myCol, myWorker, handler)

			Return myCol

		End Function

#End Region

	End Class

#End Region

#Region " EffectifDetailBovin (EFF_PAR_CATEGORIE_DETAIL) "

	''' <summary>
	''' One animal counted in one category of an effectif calculation; details about the animal
	''' itself are loaded lazily on first use.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifDetailBovin
		Inherits NewEdeUpdatableDataEntity
		Implements ICopyable(Of EffectifDetailBovin)

		Public Sub New()
			MyBase.New()
		End Sub

		Private Sub New(dRow As DataRow, rowPosition As Integer)
			MyBase.New(dRow, rowPosition)
		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

		Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
			ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

			MyBase.InternalSerializeOwnedData(writer, context)

			' The write order here must match the read order in InternalDeserializeOwnedData
			' exactly; adding, removing or reordering a field on one side only corrupts every
			' later field.
			writer.WriteOptimized(_CdEffectif)
			writer.WriteObject(_NumBovin)
			writer.WriteOptimized(_CauseEntree)
			writer.WriteOptimized(_CdCategorie)
			writer.WriteObject(_Categorie)

			' The loaded flag travels with the cached animal, so a deserialized copy does not
			' query the database again for details it already holds.
			writer.Write(_Loaded_Bovin)
			writer.WriteObject(_Bovin)

		End Sub

		Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
			ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

			MyBase.InternalDeserializeOwnedData(reader, context)

			With reader
				' Reads fields in the same order InternalSerializeOwnedData writes them.
				_CdEffectif = .ReadOptimizedInt32()
				_NumBovin = DirectCast(.ReadObject(), IdentifiantBovin)
				_CauseEntree = .ReadOptimizedString()
				_CdCategorie = .ReadOptimizedInt32()
				_Categorie = DirectCast(.ReadObject(), CategorieEffectif)

				_Loaded_Bovin = reader.ReadBoolean()
				_Bovin = DirectCast(.ReadObject(), Bovin)
			End With

		End Sub

#End Region

		Public Shadows Function Copy() As EffectifDetailBovin Implements ICopyable(Of EffectifDetailBovin).Copy
			Return DirectCast(CopyCore(), EffectifDetailBovin)
		End Function

#Region " Méthodes redéfinies de base de données "

		Protected Overrides ReadOnly Property ReloadDataRow() As DataRow
			Get
				Return ReadData(IdEffectifDetail)
			End Get
		End Property

		''' <summary>
		''' CType on the integer columns throws if a value is DBNull, while DBNull.ToString gives an
		''' empty string, so a null CauseEntree loads as empty and then fails validation.
		''' </summary>
		Protected Overrides Sub FillEntityFromDataRow(dRow As DataRow, rowPosition As Integer)

			ArgumentNullException.ThrowIfNull(dRow, NameOf(dRow))

			MyBase.SetObjectDatabasePrimaryKeyValue(CType(dRow("IDEffectifDetail"), Integer))

			_CdEffectif = CType(dRow("CdEffectif"), Integer)
			_NumBovin = New IdentifiantBovin(dRow("CpBovin").ToString(), dRow("NumBovin").ToString())
			_CauseEntree = dRow("CauseEntree").ToString()

			_CdCategorie = CType(dRow("CdCategorie"), Integer)
			' The category object is derived from its code here and in the CodeCategorie setter,
			' so the two always change together.
			_Categorie = CategorieEffectif.GetCategorieEffectif(_CdCategorie)

		End Sub

		''' <summary>
		''' Stops at the first missing field, so the user sees one warning per validation attempt.
		''' </summary>
		Protected Overrides Sub OnValidating(e As ValidatingEventArgs)

			ArgumentNullException.ThrowIfNull(e, NameOf(e))

			MyBase.OnValidating(e)

			' Identifiant du bovin
			If _NumBovin Is Nothing OrElse Not _NumBovin.IsValid Then
				MessageWarning(WarnTitleSaisieIncomplete, "L'identification du bovin est obligatoire et doit être valide !")
				e.Validated = False
				Return
			End If

			' Cause de l'entrée
			If String.IsNullOrEmpty(_CauseEntree) Then
				MessageWarning(WarnTitleSaisieIncomplete, "La cause d'entrée du bovin est obligatoire !")
				e.Validated = False
				Return
			End If

			' Catégorie
			If _CdCategorie = 0 Then
				MessageWarning(WarnTitleSaisieIncomplete, "Le code de la catégorie est obligatoire !")
				e.Validated = False
				Return
			End If

		End Sub

		''' <summary>
		''' The business identity is the database primary key, IDEffectifDetail.
		''' </summary>
		Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
			Get
				Return IdEffectifDetail.ToNumberInvariantString
			End Get
		End Property

		Public Overrides ReadOnly Property TypeEntiteMetier As String
			Get
				Return "Effectif calculé (détail)"
			End Get
		End Property

#End Region

#Region " ID de l'effectif calculé "

		Public ReadOnly Property IdEffectifDetail() As Integer
			Get
				Return CType(MyBase.DatabasePrimaryKeyValue, Integer)
			End Get
		End Property

#End Region

#Region " Code effectif "

		Private _CdEffectif As Integer

		Public Property CodeEffectif() As Integer
			Get
				Return _CdEffectif
			End Get
			Set(value As Integer)
				If Not Object.Equals(_CdEffectif, value) Then
					MyBase.OnPropertyChanging("CodeEffectif")
					_CdEffectif = value
					MyBase.OnPropertyChanged("CodeEffectif")
				End If
			End Set
		End Property

#End Region

#Region " Bovin "

		Private _NumBovin As IdentifiantBovin

		Public Property NumeroBovin() As IdentifiantBovin
			Get
				Return _NumBovin
			End Get
			Set(value As IdentifiantBovin)
				If Not Object.Equals(_NumBovin, value) Then
					MyBase.OnPropertyChanging("NumeroBovin", "NumBovinFormatted", "BovinSexe", "BovinDateNaissance", "BovinTypeRacialPere", "BovinTypeRacialMere", "BovinTypeRacialSujet")
					_NumBovin = value
					' Clearing the flag makes the next Bovin* property read fetch the animal for
					' the new identifier instead of showing the previous one.
					_Loaded_Bovin = False
					MyBase.OnPropertyChanged("NumeroBovin", "NumBovinFormatted", "BovinSexe", "BovinDateNaissance", "BovinTypeRacialPere", "BovinTypeRacialMere", "BovinTypeRacialSujet")
				End If
			End Set
		End Property

		Public ReadOnly Property NumBovinFormatted As String
			Get
				Return If(_NumBovin IsNot Nothing, _NumBovin.IdentifiantBovinFormatted, String.Empty)
			End Get
		End Property

#Region " Bovin (pour références étendues) "

		Private _Loaded_Bovin As Boolean
		Private _Bovin As Bovin

		Public ReadOnly Property BovinSexe As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				' Keeps only the first letter of the Sexe value's name.
				Return If(_Bovin IsNot Nothing, _Bovin.Sexe.ToString.Substring(0, 1), String.Empty)
			End Get
		End Property

		Public ReadOnly Property BovinDateNaissance As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				Return If(_Bovin IsNot Nothing, _Bovin.DateNaissance.ToShortDateString, Nothing)
			End Get
		End Property

		Public ReadOnly Property BovinTypeRacialPere As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				Return If(_Bovin IsNot Nothing AndAlso _Bovin.TypeRacialPereIpg IsNot Nothing, _Bovin.TypeRacialPereIpg.CodeRace, String.Empty)
			End Get
		End Property

		Public ReadOnly Property BovinTypeRacialMere As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				Return If(_Bovin IsNot Nothing AndAlso _Bovin.TypeRacialMereIpg IsNot Nothing, _Bovin.TypeRacialMereIpg.CodeRace, String.Empty)
			End Get
		End Property

		Public ReadOnly Property BovinTypeRacialSujet As String
			Get
				If Not _Loaded_Bovin Then LoadBovin()
				Return If(_Bovin IsNot Nothing AndAlso _Bovin.TypeRacialSujet IsNot Nothing, _Bovin.TypeRacialSujet.CodeRace, String.Empty)
			End Get
		End Property

		Private Sub LoadBovin()
			' The flag is set even when Load returns Nothing, so a missing animal is looked up
			' once and the Bovin* properties then return their empty values.
			_Bovin = Bovin.Load(_NumBovin)
			_Loaded_Bovin = True
		End Sub

		''' <summary>
		''' Reloads even if the animal was already loaded, e.g. to pick up changes made in the
		''' database since the first read.
		''' </summary>
		Public Sub ForceLoadBovinFromDatabase()
			LoadBovin()
		End Sub

#End Region

#End Region

#Region " Cause de l'entrée "

		Private _CauseEntree As String

		Public Property CauseEntree() As String
			Get
				Return _CauseEntree
			End Get
			Set(value As String)
				If Not Object.Equals(_CauseEntree, value) Then
					MyBase.OnPropertyChanging("CauseEntree")
					_CauseEntree = value
					MyBase.OnPropertyChanged("CauseEntree")
				End If
			End Set
		End Property

#End Region

#Region " Catégorie "

		Private _CdCategorie As Integer
		Private _Categorie As CategorieEffectif

		Public Property CodeCategorie() As Integer
			Get
				Return _CdCategorie
			End Get
			Set(value As Integer)
				If Not Object.Equals(_CdCategorie, value) Then
					' Categorie and the two name properties depend on the code, so their change
					' notifications are raised with it.
					MyBase.OnPropertyChanging("CodeCategorie", "Categorie", "CategorieNomCourt", "CategorieNomLong")
					_CdCategorie = value
					_Categorie = CategorieEffectif.GetCategorieEffectif(_CdCategorie)
					MyBase.OnPropertyChanged("CodeCategorie", "Categorie", "CategorieNomCourt", "CategorieNomLong")
				End If
			End Set
		End Property

		Public ReadOnly Property Categorie() As CategorieEffectif
			Get
				Return _Categorie
			End Get
		End Property

		Public ReadOnly Property CategorieNomCourt() As String
			Get
				' A code with no matching category shows this marker rather than an empty name.
				Return If(_Categorie IsNot Nothing, _Categorie.NomCourt, "## ERROR ##")
			End Get
		End Property

		Public ReadOnly Property CategorieNomLong() As String
			Get
				Return If(_Categorie IsNot Nothing, _Categorie.NomLong, "## ERROR ##")
			End Get
		End Property

#End Region

#Region " Load "

		Private Shared Function ReadData(idEffectifDetail As Integer) As DataRow
			Return NewEdeDataWorker.NewInstance().GetDataRow(CommandType.StoredProcedure, "stats.sp_get_EFF_PAR_CATEGORIE_DETAIL",
				New SqlParameter("@IDEffectifDetail", idEffectifDetail))
		End Function

		''' <summary>
		''' Returns Nothing when no row matches the identifier.
		''' </summary>
		Public Shared Function Load(idEffectifDetail As Integer) As EffectifDetailBovin
			Dim dRow As DataRow = ReadData(idEffectifDetail)
			If dRow IsNot Nothing Then
				Return New EffectifDetailBovin(dRow, 1)
			End If
			Return Nothing
		End Function

#End Region

	End Class

#End Region

#Region " EffectifDetailBovinCollection (col_EFF_PAR_CATEGORIE_DETAIL) "

	''' <summary>
	''' Animals of one Effectif, filled from stats.sp_getcol_EFF_PAR_CATEGORIE_DETAIL.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifDetailBovinCollection
		Inherits NewBaseEdeUpdatableDataEntityCollection(Of EffectifDetailBovin)

		Private Sub New()
			MyBase.New()
		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

#End Region

#Region " New / NewCollection "

		Public Shared Shadows Function NewInstance() As EffectifDetailBovinCollection
			Return New EffectifDetailBovinCollection()
		End Function

		Public Shared Shadows Function NewInstance(queryResult As IEnumerable(Of EffectifDetailBovin)) As EffectifDetailBovinCollection
			Dim myCol As EffectifDetailBovinCollection = EffectifDetailBovinCollection.NewInstance()
			myCol.InitializeCollection(queryResult)
			Return myCol
		End Function

#End Region

#Region " Load "

		Public Overloads Shared Function Load(eff As Effectif) As EffectifDetailBovinCollection
			Return InternalLoad(eff, Nothing)
		End Function

		Public Overloads Shared Function Load(eff As Effectif, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifDetailBovinCollection
			Return InternalLoad(eff, handler)
		End Function

		''' <summary>
		''' Returns Nothing when the worker returns no table; callers must test the result.
		''' </summary>
		Private Overloads Shared Function InternalLoad(eff As Effectif, handler As EventHandler(Of DataProcessingEventArgs)) As EffectifDetailBovinCollection

			ArgumentNullException.ThrowIfNull(eff, NameOf(eff))

			Dim myWorker As NewLordarenDataWorker = NewEdeDataWorker.NewInstance()
			Dim myCol As EffectifDetailBovinCollection = EffectifDetailBovinCollection.NewInstance()

			ConnectDataProcessingEvents(myCol, myWorker, handler)

			' The parent's IdEffectif is sent as @CdEffectif, so the detail rows are those whose
			' CdEffectif equals that identifier.
			Dim myDT As DataTable = myWorker.GetDataTable(handler, CommandType.StoredProcedure, "stats.sp_getcol_EFF_PAR_CATEGORIE_DETAIL",
				New SqlParameter("@CdEffectif", eff.IdEffectif))

			If myDT Is Nothing Then
				myCol = Nothing

			Else
				myCol.Fill(True, myDT)

			End If

			DisconnectDataProcessingEvents(myCol, myWorker, handler)

			Return myCol

		End Function

#End Region

	End Class

#End Region

#Region " EffectifDetailCategorie "

#Region " EffectifDetailCategorie "

	''' <summary>
	''' Groups the animals of one effectif calculation that share one category; the codes come from
	''' the first animal added.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifDetailCategorie
		Inherits BaseEntity
		Implements ICopyable(Of EffectifDetailCategorie)

		''' <summary>
		''' The animal list is kept read-only so animals enter only through AddBovin, which checks
		''' that they match the group.
		''' </summary>
		Public Sub New()
			MyBase.New()

			_Bovins = EffectifDetailBovinCollection.NewInstance()
			_Bovins.LectureSeule = True

		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

		Protected Overrides Sub InternalSerializeOwnedData(writer As GallaTor.FastSerializer.SerializationWriter, context As Object)
			ArgumentNullException.ThrowIfNull(writer, NameOf(writer))

			MyBase.InternalSerializeOwnedData(writer, context)

			' The write order here must match InternalDeserializeOwnedData field for field.
			writer.WriteOptimized(_CdEffectif)
			writer.WriteObject(_Bovins)
			writer.WriteOptimized(_CdCategorie)
			writer.WriteObject(_Categorie)
		End Sub

		Protected Overrides Sub InternalDeserializeOwnedData(reader As GallaTor.FastSerializer.SerializationReader, context As Object)
			ArgumentNullException.ThrowIfNull(reader, NameOf(reader))

			MyBase.InternalDeserializeOwnedData(reader, context)

			With reader
				_CdEffectif = .ReadOptimizedInt32()
				_Bovins = DirectCast(.ReadObject(), EffectifDetailBovinCollection)
				_CdCategorie = .ReadOptimizedInt32()
				_Categorie = DirectCast(.ReadObject, CategorieEffectif)
			End With

		End Sub

#End Region

		Public Shadows Function Copy() As EffectifDetailCategorie Implements ICopyable(Of EffectifDetailCategorie).Copy
			Return DirectCast(CopyCore(), EffectifDetailCategorie)
		End Function

		Public Overrides ReadOnly Property IdentiteEntiteMetier() As String
			Get
				' An Integer compared with Nothing is compared with 0, so a group with no animals
				' yet reports "[Vide]"; otherwise effectif 12 and category 3 give "12-3".
				If _CdEffectif = Nothing Then Return "[Vide]"
				Return _CdEffectif.ToNumberInvariantString & "-" & _CdCategorie.ToNumberInvariantString
			End Get
		End Property

		Public Overrides ReadOnly Property TypeEntiteMetier As String
			Get
				Return "Catégories d'effectif calculées"
			End Get
		End Property

#Region " Code effectif "

		Private _CdEffectif As Integer

		Public ReadOnly Property CodeEffectif() As Integer
			Get
				Return _CdEffectif
			End Get
		End Property

#End Region

#Region " Bovins de la catégorie "

		Private _Bovins As EffectifDetailBovinCollection

		Public ReadOnly Property NombreBovins As Integer
			Get
				Return _Bovins.Count
			End Get
		End Property

		Public ReadOnly Property Bovins As EffectifDetailBovinCollection
			Get
				Return _Bovins
			End Get
		End Property

		''' <summary>
		''' The first animal fixes the group's CodeEffectif and CodeCategorie; each later animal
		''' must match both or an InvalidOperationException is thrown and the animal is not added.
		''' </summary>
		Public Sub AddBovin(bov As EffectifDetailBovin)

			ArgumentNullException.ThrowIfNull(bov, NameOf(bov))

			If _Bovins.Count > 0 Then
				' - Contrôle de cohérence : même calcul
				' - Contrôle de cohérence : même catégorie
				If _CdEffectif <> bov.CodeEffectif Then
					Throw New InvalidOperationException(StringExtensions.ToFormatInvariant("Le bovin '{0}' ne peut être ajouté à cette catégorie car il ne fait pas partie du même calcul d'effectif.", bov.NumeroBovin.ToString()))
				End If
				If _CdCategorie <> bov.CodeCategorie Then
					Throw New InvalidOperationException(StringExtensions.ToFormatInvariant("Le bovin '{0}' ne peut être ajouté à cette catégorie car il ne fait pas partie de la même catégorie.", bov.NumeroBovin.ToString()))
				End If
			Else
				' Premier bovin ajouté, remonter le code catégorie
				MyBase.OnPropertyChanging("CodeCategorie", "CodeEffectif", "Categorie", "CategorieNomCourt", "CategorieNomLong", "IdentiteEntiteMetier")
				_CdEffectif = bov.CodeEffectif
				_CdCategorie = bov.CodeCategorie
				_Categorie = bov.Categorie
				MyBase.OnPropertyChanged("CodeCategorie", "CodeEffectif", "Categorie", "CategorieNomCourt", "CategorieNomLong", "IdentiteEntiteMetier")
			End If

			MyBase.OnPropertyChanging("NombreBovins", "Bovins")
			' Read-only is lifted only for this one Add and restored straight after.
			_Bovins.LectureSeule = False
			_Bovins.Add(bov)
			_Bovins.LectureSeule = True
			MyBase.OnPropertyChanged("NombreBovins", "Bovins")

		End Sub

		''' <summary>
		''' Triggers one database load per animal in the group.
		''' </summary>
		Public Sub ForceLoadBovinsFromDatabase()
			For Each itcEffDetBov As EffectifDetailBovin In _Bovins
				itcEffDetBov.ForceLoadBovinFromDatabase()
			Next
		End Sub

#End Region

#Region " Catégorie "

		Private _CdCategorie As Integer
		Private _Categorie As CategorieEffectif

		Public ReadOnly Property CodeCategorie() As Integer
			Get
				Return _CdCategorie
			End Get
		End Property

		Public ReadOnly Property Categorie() As CategorieEffectif
			Get
				Return _Categorie
			End Get
		End Property

		Public ReadOnly Property CategorieNomCourt() As String
			Get
				Return If(_Categorie IsNot Nothing, _Categorie.NomCourt, "## ERROR ##")
			End Get
		End Property

		Public ReadOnly Property CategorieNomLong() As String
			Get
				Return If(_Categorie IsNot Nothing, _Categorie.NomLong, "## ERROR ##")
			End Get
		End Property

#End Region

	End Class

#End Region

#Region " EffectifDetailCategorieCollection "

	''' <summary>
	''' Holds at most one EffectifDetailCategorie per category code; InsertItem enforces this.
	''' </summary>
	<Serializable()>
	Public NotInheritable Class EffectifDetailCategorieCollection
		Inherits BaseEntityCollection(Of EffectifDetailCategorie)

		Private Sub New()
			MyBase.New()
		End Sub

#Region " Sérialisation "

		Private Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
			MyBase.New(info, context)
		End Sub

		<Security.SecurityCritical(), Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand, SerializationFormatter:=True)>
		Public Overrides Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
			MyBase.GetObjectData(info, context)
		End Sub

#End Region

#Region " Méthodes pour usage de collection d'entités métier "

		''' <summary>
		''' Two groups count as equal when their category codes match, whatever their CodeEffectif
		''' or animals.
		''' </summary>
		Public Overloads Function Contains(effCat As EffectifDetailCategorie) As Boolean

			ArgumentNullException.ThrowIfNull(effCat, NameOf(effCat))

			For Each itc As EffectifDetailCategorie In MyBase.Items
				If itc.CodeCategorie = effCat.CodeCategorie Then Return True
			Next

			' Non trouvé
			Return False

		End Function

#End Region

		''' <summary>
		''' Rejects a second group with an already present category code, so each category appears
		''' at most once per collection; e.g. adding a group of category 3 when one already exists
		''' throws.
		''' </summary>
		Protected Overrides Sub InsertItem(index As Integer, item As EffectifDetailCategorie)

			ArgumentNullException.ThrowIfNull(item, NameOf(item))

			If Me.Contains(item) Then
				Throw New InvalidOperationException(StringExtensions.ToFormatInvariant("La collection possède déjà une catégorie d'effectif n°{0}", item.CodeCategorie.ToNumberInvariantString()))
			End If

			MyBase.InsertItem(index, item)

		End Sub

#Region " New / NewCollection "

		Public Shared Shadows Function NewInstance() As EffectifDetailCategorieCollection
			Return New EffectifDetailCategorieCollection()
		End Function

		Public Shared Shadows Function NewInstance(queryResult As IEnumerable(Of EffectifDetailCategorie)) As EffectifDetailCategorieCollection
			Dim myCol As EffectifDetailCategorieCollection = EffectifDetailCategorieCollection.NewInstance()
			myCol.InitializeCollection(queryResult)
			Return myCol
		End Function

#End Region

	End Class

#End Region

#End Region

End Namespace
