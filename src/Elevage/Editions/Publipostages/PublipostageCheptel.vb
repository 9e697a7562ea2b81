Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Editions.GroupeDocuments
Imports Lordaren.Elevage.Objets.Arsoe
Imports Microsoft.Data.SqlClient

Namespace Elevage.Editions.Publipostages

	''' <summary>
	''' Mailing of herds (template ListeVerifN98): searched in mass, added one by one, reminded,
	''' and their replies recorded.
	''' </summary>
	Public NotInheritable Class PublipostageCheptel
		Inherits BasePublipostage(Of Cheptel)
		Implements IEditionMasseElevage, IEditionPonctuelle(Of Cheptel), IEditionRelance, ISuiviReponse

		Public Sub New(services As IServiceProvider, annee As Annee)
			MyBase.New(services, annee)
			GroupesDocuments.Add(New GroupeDocumentListeVerifN98(services, annee))
		End Sub

		Private ReadOnly Property IdModele As Integer
			Get
				Return If(Modele Is Nothing, 0, Modele.Id)
			End Get
		End Property

		''' <summary>The herds of the department (all for NonDefini) in the bovine categories asked, at most iMaxElements (0: all).</summary>
		Public Sub RechercheEditMasse(iMaxElements As Integer, departement As Departement, bElevHcp As Boolean, bElevCpl As Boolean, bElevCpv As Boolean, bElevCplv As Boolean) Implements IEditionMasseElevage.RechercheEditMasse
			Dim dt As DataTable = NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_cherche_edit_masse",
				New SqlParameter("@Departement", CInt(departement)), New SqlParameter("@MaxElements", iMaxElements),
				New SqlParameter("@Hcp", bElevHcp), New SqlParameter("@Cpl", bElevCpl), New SqlParameter("@Cpv", bElevCpv), New SqlParameter("@Cplv", bElevCplv))
			Items.Clear()
			If dt Is Nothing Then Return
			For Each dRow As DataRow In dt.Rows
				Dim chept As Cheptel = Cheptel.Load(New IdentifiantCheptel(dRow("CpCheptel").ToString(), dRow("NumCheptel").ToString()))
				If chept IsNot Nothing Then Items.Add(chept)
			Next
		End Sub

		''' <summary>Adds the herd unless it is already there.</summary>
		Public Sub AjouterElement(entity As Cheptel) Implements IEditionPonctuelle(Of Cheptel).AjouterElement
			If Not Items.Any(Function(c) c.NumeroCheptel.Equals(entity.NumeroCheptel)) Then Items.Add(entity)
		End Sub

		Public Sub SupprimerElement(entity As Cheptel) Implements IEditionPonctuelle(Of Cheptel).SupprimerElement
			Items.Remove(Items.FirstOrDefault(Function(c) c.NumeroCheptel.Equals(entity.NumeroCheptel)))
		End Sub

		''' <summary>The histories of the template and year whose last edition, older than nbJours days, got no reply.</summary>
		Public Sub RechercheRelance(maxRecords As Integer, nbJours As Integer) Implements IEditionRelance.RechercheRelance
			RelanceItems = EditHistoElevageCollection.LoadARelancer(nbJours, IdModele, Annee, maxRecords)
		End Sub

		''' <summary>The editions of the template and year awaiting a reply, in the department (67 or 68; any other: all).</summary>
		Public Sub RechercheNonReponse(dept As Departement) Implements ISuiviReponse.RechercheNonReponse
			AttenteReponseItems = EditHistoViewElevageCollection.LoadAttenteReponse(Date.Now, IdModele, Annee, dept)
		End Sub

		''' <summary>Records the reply on each selected edition awaiting one.</summary>
		Public Sub EnregistreReponse(codeReponse As String) Implements ISuiviReponse.EnregistreReponse
			For Each view As EditHistoViewElevage In AttenteReponseItems.Cast(Of EditHistoViewElevage)().Where(Function(v) v.Selected).ToList()
				view.Suivi.CodeReponse = codeReponse
				view.Suivi.DateReponse = Date.Now
				view.EditHisto.SaveToDatabase()
			Next
		End Sub

	End Class

End Namespace
