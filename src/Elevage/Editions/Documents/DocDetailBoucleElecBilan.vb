Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Elevage.Objets.Arsoe
Imports Lordaren.Elevage.Objets.Statistiques

Namespace Elevage.Editions.Documents

	''' <summary>Detail of the electronic N10 and R2 tags of a herd over the period of its bilan, sent to the herd's address.</summary>
	Public NotInheritable Class DocDetailBoucleElecBilan
		Inherits BaseDetailBoucleElecBovin(Of BilanBoucBovinElec)

		Public Sub New(services As IServiceProvider, nombreExemplaires As Integer)
			MyBase.New(services, nombreExemplaires)
		End Sub

		Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of BilanBoucBovinElec, WordDocument))
			MyBase.OnDocumentBeginWriteData(e)
			Dim bilan As BilanBoucBovinElec = e.DataEntity
			Dim adr As IAdresse = If(Cheptel.Load(bilan.NumeroCheptel), bilan)
			e.Cancel = Not WriteDocument(e, adr, bilan.NumeroCheptel, New Periode(bilan.DateDebutPeriode, bilan.DateFinPeriode))
		End Sub

	End Class

End Namespace
