Imports Microsoft.Data.SqlClient

Namespace Facturation.Objets.Extractions

    ''' <summary>Mise en place de volailles d'un cheptel (liste Alsace volaille), avec la famille de sa catégorie.</summary>
    Public NotInheritable Class CvoListeVolaille

        Friend Sub New(dRow As DataRow)
            DateMiseEnPlace = CDate(dRow("DtMiseEnPlace"))
            Categorie = dRow("CdCategorie").ToString()
            Famille = If(dRow.IsNull("Famille"), Nothing, dRow("Famille").ToString())
            EstCaisseCoupDur = Not dRow.IsNull("CaisseCoupDur") AndAlso CBool(dRow("CaisseCoupDur"))
            Quantite = CInt(dRow("Quantite"))
        End Sub

        Public ReadOnly Property DateMiseEnPlace As Date
        Public ReadOnly Property Categorie As String
        ''' <summary>Nothing pour une catégorie inconnue.</summary>
        Public ReadOnly Property Famille As String
        ''' <summary>La catégorie cotise à la caisse de coup dur.</summary>
        Public ReadOnly Property EstCaisseCoupDur As Boolean
        Public ReadOnly Property Quantite As Integer

    End Class

    ''' <summary>Mises en place de volailles.</summary>
    Public NotInheritable Class CvoListeVolailleCollection
        Inherits List(Of CvoListeVolaille)

        ''' <summary>Les mises en place du cheptel entre deux dates.</summary>
        Public Shared Function LoadCheptel(debut As Date, fin As Date, numero As IdentifiantCheptel) As CvoListeVolailleCollection
            Dim coll As New CvoListeVolailleCollection
            For Each dRow As DataRow In NewEdeDataWorker.NewInstance().GetDataTable(Nothing, CommandType.StoredProcedure, "ede.sp_getcol_CVO_LISTE_VOLAILLE_Cheptel",
                New SqlParameter("@CpCheptel", numero.CodePays), New SqlParameter("@NumCheptel", numero.Numero),
                New SqlParameter("@DtDebut", debut), New SqlParameter("@DtFin", fin)).Rows
                coll.Add(New CvoListeVolaille(dRow))
            Next
            Return coll
        End Function

        ''' <summary>
        ''' Le détail par famille pour une cotisation, et les volailles de la caisse de coup dur ;
        ''' InvalidOperationException pour une catégorie sans famille.
        ''' </summary>
        Public Function ToDetailCotisationVolailleCollection(typCot As TypeCotisation) As DetailCotisationVolailleCollection
            Dim inconnue As CvoListeVolaille = Me.FirstOrDefault(Function(m) m.Famille Is Nothing)
            If inconnue IsNot Nothing Then
                Throw New InvalidOperationException(String.Format("La catégorie de volailles <{0}> mise en place le {1:d} n'a pas de famille pour la cotisation {2}.", inconnue.Categorie, inconnue.DateMiseEnPlace, typCot.Libelle))
            End If
            Dim detail As New DetailCotisationVolailleCollection
            For Each fam In Me.GroupBy(Function(m) m.Famille)
                detail.Add(New DetailCotisationVolaille(fam.Key, fam.Sum(Function(m) m.Quantite)))
            Next
            detail.QuantiteCaisseCoupDur = Me.Where(Function(m) m.EstCaisseCoupDur).Sum(Function(m) m.Quantite)
            Return detail
        End Function

    End Class

End Namespace
