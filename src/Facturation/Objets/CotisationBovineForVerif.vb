' Extends a contribution with four decimal figures used to check the declared cattle count: a
' computed count, its rounded form, the count at the current date and an electronic notification
' rate. They are filled from a DataRow on first load and are written and read in one fixed order
' by the fast serializer. Properties built on them derive anomaly flags. When NombreBovins or
' FactureAnnule changes, change notifications are also raised for the three flags, because their
' values depend on those two properties.
Imports GallaTor.Objets.Core
Imports GallaTor.FastSerializer
Imports System.Runtime.Serialization

Namespace Facturation.Objets
#Region " CotisationBovineForVerif "
  <Serializable()>
  Public NotInheritable Class CotisationBovineForVerif
    Inherits Cotisation
    Implements ICopyable(Of CotisationBovineForVerif)

#Region " Fields "
    Private _NbBovinsCalcule As Decimal
    Private _NbBovinsCalculeArrondi As Decimal
    Private _NbBovinsDtJour As Decimal
    Private _TauxNotifElectronique As Decimal
#End Region

#Region " Constructors "

    ''' <summary>
    ''' Leaves all four figures at zero.
    ''' </summary>
    Public Sub New()
      'Constructeur par défaut requis pour la sérialisation XML
    End Sub

    ''' <summary>
    ''' Constructeur utilisé lors du chargement des objets à partir de la base de données
    ''' </summary>
    ''' <param name="dRow"></param>
    Private Sub New(ByVal dRow As DataRow, rowPosition As Integer)
      MyBase.New(dRow, rowPosition)
    End Sub

#If Not Silverlight Then
    Private Sub New(info As SerializationInfo, context As StreamingContext)
      MyBase.New(info, context)
    End Sub
#End If

#End Region

#Region " GetObjectData "

#If Not Silverlight Then
    <System.Security.SecurityCritical()>
    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      MyBase.GetObjectData(info, context)

    End Sub
#End If

#End Region

#Region " Serialisation "
    Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
      If writer Is Nothing Then Throw New ArgumentNullException(NameOf(writer))


      'Sérialisation des données propres à cet objet

      MyBase.InternalSerializeOwnedData(writer, context)
      ' This write order, after the base data, must match the read order in
      ' InternalDeserializeOwnedData; changing one without the other shifts every value read.
      writer.WriteOptimized(Me._NbBovinsCalcule)
      writer.WriteOptimized(Me._NbBovinsCalculeArrondi)
      writer.WriteOptimized(Me._NbBovinsDtJour)
      writer.WriteOptimized(Me._TauxNotifElectronique)
    End Sub
    Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
      If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))

      'Désérialisation des données propres à cet objet
      MyBase.InternalDeserializeOwnedData(reader, context)
      With reader
        Me._NbBovinsCalcule = .ReadOptimizedDecimal()
        Me._NbBovinsCalculeArrondi = .ReadOptimizedDecimal()
        Me._NbBovinsDtJour = .ReadOptimizedDecimal()
        Me._TauxNotifElectronique = .ReadOptimizedDecimal()
      End With
    End Sub
#End Region

#Region " Methods "

    Public Overloads Function Copy() As CotisationBovineForVerif Implements ICopyable(Of CotisationBovineForVerif).Copy
      ' DirectCast throws InvalidCastException if CopyCore returns an object of another type.
      Return DirectCast(MyBase.CopyCore(), CotisationBovineForVerif)
    End Function

#End Region

#Region " Méthodes surchargée et propriétés de notification "

    Protected Overrides Sub AfterPropertyChanging(ByVal propName As String)

      MyBase.AfterPropertyChanging(propName)

      Select Case propName
        Case "NombreBovins", "FactureAnnule"
          ' Notifies the derived flags before the change; the matching changed notification
          ' follows in AfterPropertyChanged.
          Me.OnPropertyChanging("EstAnomalieNombreDifferent", "EstAnomalieCheptelVide", "EstSansAnomalies")
      End Select

    End Sub

    Protected Overrides Sub AfterPropertyChanged(ByVal propName As String)

      MyBase.AfterPropertyChanged(propName)

      Select Case propName
        Case "NombreBovins", "FactureAnnule"
          Me.OnPropertyChanged("EstAnomalieNombreDifferent", "EstAnomalieCheptelVide", "EstSansAnomalies")
      End Select
    End Sub

#End Region

#Region " Chargement "

    Protected Overrides Sub FillEntityFromDataRow(ByVal dRow As DataRow, ByVal rowPosition As Integer)
      If dRow Is Nothing Then Throw New ArgumentNullException(NameOf(dRow))

      MyBase.FillEntityFromDataRow(dRow, rowPosition)

      ' On a reload the four figures keep their current values. A null column also leaves its
      ' field unchanged, which is zero on a fresh object.
      If Not Me.IsDataReloading Then
        If Not dRow.IsNull("NbBovinsCalcule") Then Me._NbBovinsCalcule = CDec(dRow("NbBovinsCalcule"))
        If Not dRow.IsNull("NbBovinsCalculeArrondi") Then Me._NbBovinsCalculeArrondi = CDec(dRow("NbBovinsCalculeArrondi"))
        If Not dRow.IsNull("NbBovinsDtJour") Then Me._NbBovinsDtJour = CDec(dRow("NbBovinsDtjour"))
        If Not dRow.IsNull("TauxNotifElectronique") Then Me._TauxNotifElectronique = CDec(dRow("TauxNotifElectronique"))
      End If
    End Sub

#End Region

#Region " Properties "

#Region " Implementation "

    ''' <summary>
    ''' Retourne le libellé du type de l'objet métier (par exemple "Cliente de saisie").
    ''' </summary>
    Public Overrides ReadOnly Property TypeEntiteMetier As String
      Get
        Return "Cotisation bovine pour vérification"
      End Get
    End Property

#End Region

#Region " Metier "

    Public ReadOnly Property NombreBovinsCalcule As Decimal
      Get
        ' Uses the rounded count when the contribution type asks for rounding; a missing
        ' TypeCotisation counts as no rounding. Example: a computed 12.4 with a rounded 12 gives
        ' 12 with rounding and 12.4 without.
        Return If(If(Me.TypeCotisation?.NombreBovinsArrondi, False), Me._NbBovinsCalculeArrondi, Me._NbBovinsCalcule)
      End Get
    End Property

    Public ReadOnly Property DifferenceBovins As Decimal
      Get
        ' Positive when the computed count exceeds the declared one: 12 computed against 10
        ' declared gives 2.
        Return Me.NombreBovinsCalcule - Me.NombreBovins
      End Get
    End Property

    Public ReadOnly Property NombreBovinsDateJour As Decimal
      Get
        Return Me._NbBovinsDtJour
      End Get
    End Property

    Public ReadOnly Property TauxNotifElectronique() As Decimal
      Get
        Return Me._TauxNotifElectronique
      End Get
    End Property

    Public ReadOnly Property EstSansAnomalies() As Boolean
      Get
        ' True only when neither anomaly holds; And evaluates both operands every time.
        Return Not Me.EstAnomalieCheptelVide And Not Me.EstAnomalieNombreDifferent
      End Get
    End Property

    Public ReadOnly Property EstAnomalieCheptelVide() As Boolean
      Get
        ' A cancelled invoice never flags an empty herd.
        Return Not Me.FactureAnnule And Me.NombreBovinsDateJour = 0
      End Get
    End Property

    Public ReadOnly Property EstAnomalieNombreDifferent() As Boolean
      Get
        ' Follows the rounding choice above, so 12.4 computed against a declared 12 is an anomaly
        ' only without rounding.
        Return Me.NombreBovins <> Me.NombreBovinsCalcule
      End Get
    End Property

#End Region

#End Region

  End Class
#End Region

End Namespace
