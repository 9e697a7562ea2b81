Imports Lordaren.Elevage.Objets.Arsoe

Namespace Elevage.Editions.Documents

	''' <summary>Run of N10 tags with consecutive numbers, one electronic type and one order date.</summary>
	Friend Class SerieN10
		Public Property Debut As IdentifiantBovin
		Public Property Fin As IdentifiantBovin
		Public Property TypeElectronique As String
		Public Property DateCommande As DateOnly
		Public Property Nombre As Integer
	End Class

	''' <summary>One R2 electronic tag of the detail.</summary>
	Friend Class BoucleR2Elec
		Public Property Numero As IdentifiantBovin
		Public Property TypeElectronique As String
		Public Property DateCommande As DateOnly
	End Class

End Namespace
