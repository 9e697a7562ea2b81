' Builds yearly activity summaries by regrouping monthly activity records. Each public Load checks
' its argument and forwards to the matching InternalLoad. InternalLoad fetches a
' BilanActiviteCLCollection for one year or for one sector, and can drop the records of the
' current month. It then puts the remaining records into dictionary buckets, keyed by controller
' number for a year or by year number for a sector, and turns each bucket into one
' BilanAnnuelActiviteCL. Both constructors are private, so instances come only from NewInstance
' and Load.
Imports GallaTor.Extensions
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.References
Imports Lordaren.Elevage.Objets.Arsoe
Imports System.Runtime.Serialization
Namespace Elevage.Objets.ControlePerfLait
''' <summary>
''' Bilan annuel des activités d'un secteur
''' </summary>
<Serializable()> _
Public NotInheritable Class BilanAnnuelActiviteCLCollection
    Inherits BaseEntityCollection(Of BilanAnnuelActiviteCL)

#Region " Constructeur "

    ''' <summary>
    ''' Private so that callers go through NewInstance or Load.
    ''' </summary>
    Private Sub New()
        MyBase.New()
    End Sub

    Private Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

#End Region

#Region " Methodes "

    <Security.SecurityCritical()> _
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
    End Sub

#End Region

#Region " Shared Methodes "

    Public Shared Function NewInstance() As BilanAnnuelActiviteCLCollection
        Return New BilanAnnuelActiviteCLCollection
    End Function

    ''' <summary>
    ''' A fresh empty collection is created first, then filled from the given sequence by the base
    ''' InitializeCollection.
    ''' </summary>
    Public Shared Function NewInstance(ByVal queryResult As IEnumerable(Of BilanAnnuelActiviteCL)) As BilanAnnuelActiviteCLCollection
        Dim col As BilanAnnuelActiviteCLCollection = NewInstance()
        col.InitializeCollection(queryResult)
        Return col
    End Function

    ''' <summary>
    ''' Gives one summary per controller found in the year. When sansMoisCourant is True, activities
    ''' whose month is the current one are excluded. The handler overload passes its handler
    ''' unchanged to the monthly load.
    ''' </summary>
    Public Overloads Shared Function Load(ByVal an As Annee, ByVal sansMoisCourant As Boolean) As BilanAnnuelActiviteCLCollection
        If an Is Nothing Then Throw New ArgumentNullException("an")
        Return InternalLoad(an, sansMoisCourant, Nothing)
    End Function

    Public Overloads Shared Function Load(ByVal an As Annee, ByVal sansMoisCourant As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BilanAnnuelActiviteCLCollection
        If an Is Nothing Then Throw New ArgumentNullException("an")
        Return InternalLoad(an, sansMoisCourant, handler)
    End Function

    Public Overloads Shared Function Load(ByVal controleur As Lordaren.Elevage.Objets.Arsoe.Secteur, ByVal sansMoisCourant As Boolean) As BilanAnnuelActiviteCLCollection
        If controleur Is Nothing Then Throw New ArgumentNullException("controleur")
        Return InternalLoad(controleur, sansMoisCourant, Nothing)
    End Function

    Public Overloads Shared Function Load(ByVal controleur As Lordaren.Elevage.Objets.Arsoe.Secteur, ByVal sansMoisCourant As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BilanAnnuelActiviteCLCollection
        If controleur Is Nothing Then Throw New ArgumentNullException("controleur")
        Return InternalLoad(controleur, sansMoisCourant, handler)
    End Function

    Private Overloads Shared Function InternalLoad(ByVal an As Annee, ByVal sansMoisCourant As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BilanAnnuelActiviteCLCollection
        'Charger les activités de l'annee
        Dim col As BilanActiviteCLCollection = BilanActiviteCLCollection.Load(an, handler)
        ' Nothing from the monthly load is returned as Nothing, while an empty load gives an empty
        ' collection, so callers can tell the two cases apart.
        If col Is Nothing Then Return Nothing
        If col.Count = 0 Then Return New BilanAnnuelActiviteCLCollection

        'Classer par secteur
        Dim colTemp As New Dictionary(Of String, BilanActiviteCLCollection)
        ' Records are grouped by NumeroControleur. A bucket is created by the first record of a
        ' controller, and later records are appended to it. For example, six monthly records for
        ' two controllers give two buckets.
        For Each act As BilanActiviteCL In col
            'Eliminer optionnellement le mois courant
            If sansMoisCourant AndAlso act.Mois.Situation = SituationTemporelle.Actuel Then Continue For
            If colTemp.ContainsKey(act.NumeroControleur) Then
                colTemp(act.NumeroControleur).Add(act)
            Else
                colTemp.Add(act.NumeroControleur, BilanActiviteCLCollection.NewInstance)
                colTemp(act.NumeroControleur).Add(act)
            End If
        Next

        'Charger le resultat
        Dim result As New BilanAnnuelActiviteCLCollection
        ' Each bucket holds at least one record, and it yields one summary whose sector and year
        ' come from its first record. If every record was skipped as current month, no bucket
        ' exists and the result is empty rather than Nothing.
        For Each actCol As BilanActiviteCLCollection In colTemp.Values
            If actCol Is Nothing Or actCol.Count = 0 Then Continue For
            Dim act As New BilanAnnuelActiviteCL(actCol(0).Secteur, actCol(0).Annee, sansMoisCourant)
            act.Add(actCol)
            result.Add(act)
        Next

        'Renvoyer le resultat
        Return result
    End Function

    ''' <summary>
    ''' Follows the same steps as the year overload, but the records come from one sector and are
    ''' bucketed by calendar year number. A sector with records spread over two years therefore
    ''' yields two summaries.
    ''' </summary>
    Private Overloads Shared Function InternalLoad(ByVal controleur As Lordaren.Elevage.Objets.Arsoe.Secteur, ByVal sansMoisCourant As Boolean, ByVal handler As EventHandler(Of GallaTor.Data.DataProcessingEventArgs)) As BilanAnnuelActiviteCLCollection
        'Charger les activités du controleur
        Dim col As BilanActiviteCLCollection = BilanActiviteCLCollection.Load(controleur, handler)
        If col Is Nothing Then Return Nothing
        If col.Count = 0 Then Return New BilanAnnuelActiviteCLCollection

        'Classer par annee
        Dim colTemp As New Dictionary(Of Integer, BilanActiviteCLCollection)
        For Each act As BilanActiviteCL In col
            'Eliminer optionnellement le mois courant
            If sansMoisCourant AndAlso act.Mois.Situation = SituationTemporelle.Actuel Then Continue For
            If colTemp.ContainsKey(act.Annee.AnneeNumber) Then
                colTemp(act.Annee.AnneeNumber).Add(act)
            Else
                colTemp.Add(act.Annee.AnneeNumber, BilanActiviteCLCollection.NewInstance)
                colTemp(act.Annee.AnneeNumber).Add(act)
            End If
        Next

        'Charger le resultat
        Dim result As New BilanAnnuelActiviteCLCollection
        For Each actCol As BilanActiviteCLCollection In colTemp.Values
            If actCol Is Nothing Or actCol.Count = 0 Then Continue For
            ' Sector and year again come from the bucket's first record, and sansMoisCourant is
            ' handed to each summary's constructor.
            Dim act As New BilanAnnuelActiviteCL(actCol(0).Secteur, actCol(0).Annee, sansMoisCourant)
            act.Add(actCol)
            result.Add(act)
        Next

        'Renvoyer le resultat
        Return result
    End Function

#End Region

End Class
End Namespace
