' A typed collection of InfoAnneeCL entities with no loading logic of its own. Both constructors
' are private, so instances come only from NewInstance.
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports System.Runtime.Serialization
Namespace Elevage.Objets.ControlePerfLait
<Serializable()> _
Public NotInheritable Class InfoAnneeCLCollection
	Inherits BaseEntityCollection(Of InfoAnneeCL)

#Region " Constructeur "

	Private Sub New()
		MyBase.New()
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

#End Region

#Region " Shared Methodes "

	Public Shared Function NewInstance() As InfoAnneeCLCollection
		Return New InfoAnneeCLCollection
	End Function

	''' <summary>
	''' Creates an empty collection, then fills it from the given sequence through the base
	''' InitializeCollection.
	''' </summary>
	Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of InfoAnneeCL)) As InfoAnneeCLCollection
		Dim col As InfoAnneeCLCollection = NewInstance()
		col.InitializeCollection(queryResult)
		Return col
	End Function

#End Region

End Class

End Namespace
