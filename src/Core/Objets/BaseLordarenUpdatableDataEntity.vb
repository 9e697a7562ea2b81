Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core.SqlServer
Imports Lordaren.InterServices.Objets

Namespace Core.Objets

    ''' <summary>
    ''' Stored entity owned by an organisme, with its authorisation rules (display, add, modify,
    ''' delete).
    ''' </summary>
    <Serializable()>
    Public MustInherit Class BaseLordarenUpdatableDataEntity
        Inherits SqlServerUpdatableDataEntity

#Region "Constructeurs"

        ''' <summary>
        ''' Leaves Regles as Nothing, like the row-only constructors further down.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Stores the four rules by position: display, add, modify, delete. Regles is the auto
        ''' property backed by _Regles.
        ''' </summary>
        Protected Sub New(regleAffichage As RegleAutorisationEntite, regleAjout As RegleAutorisationEntite, regleModification As RegleAutorisationEntite, regleSuppression As RegleAutorisationEntite)
            _Regles = {regleAffichage, regleAjout, regleModification, regleSuppression}
        End Sub

        ''' <summary>
        ''' The base reads the row before the rules are set; the organisme code is not taken from
        ''' the row.
        ''' </summary>
        Protected Sub New(regleAffichage As RegleAutorisationEntite, regleAjout As RegleAutorisationEntite, regleModification As RegleAutorisationEntite, regleSuppression As RegleAutorisationEntite, dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
            _Regles = {regleAffichage, regleAjout, regleModification, regleSuppression}
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        ''' <summary>
        ''' The flag goes unchanged to the base constructor. Regles stays Nothing.
        ''' </summary>
        Protected Sub New(dRow As DataRow, rowPosition As Integer, bNoDatastateChangeToPersistant As Boolean)
            MyBase.New(dRow, rowPosition, bNoDatastateChangeToPersistant)
        End Sub

        ''' <summary>
        ''' Sets no rules; InternalDeserializeOwnedData restores both the code and the rules.
        ''' </summary>
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region ' Constructeurs

#Region "Sérialisation binaire"

        ''' <summary>
        ''' The write order (base, code, rules) must match InternalDeserializeOwnedData. The cached
        ''' Organisme is not written here.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_CodeOrganisme)
            writer.WriteObject(_Regles)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            ' Same order as the writer. Since the Organisme cache is not restored, the getter
            ' reloads it from the code on first read.
            _CodeOrganisme = reader.ReadOptimizedString
            _Regles = CType(reader.ReadObject, RegleAutorisationEntite())
        End Sub

#End Region ' Sérialisation binaire

#Region "Propriétés"

        Private _CodeOrganisme As String
        ''' <summary>
        ''' Cache filled by the Organisme getter or setter, and cleared whenever CodeOrganisme
        ''' changes.
        ''' </summary>
        Private _Organisme As Organisme

        ''' <summary>Rules in the constructor's order: display, add, modify, delete.</summary>
        Public ReadOnly Property Regles As RegleAutorisationEntite()

        Public Property CodeOrganisme As String
            Get
                Return _CodeOrganisme
            End Get
            Set(value As String)
                ' An equal code leaves the cache and raises no events. Otherwise both properties
                ' are notified and the cache is dropped.
                If Object.Equals(_CodeOrganisme, value) Then Return
                OnPropertyChanging("CodeOrganisme", "Organisme")
                _CodeOrganisme = value
                _Organisme = Nothing
                OnPropertyChanged("CodeOrganisme", "Organisme")
            End Set
        End Property

        ''' <summary>The owner, loaded from CodeOrganisme on first read.</summary>
        Public Property Organisme As Organisme
            Get
                ' An empty or Nothing code never triggers a load. A failed lookup that returns
                ' Nothing is retried on each read.
                If _Organisme Is Nothing AndAlso Not String.IsNullOrEmpty(_CodeOrganisme) Then _Organisme = Organisme.Load(_CodeOrganisme)
                Return _Organisme
            End Get
            Set(value As Organisme)
                ' Setting the object updates the code first, with its notifications, then caches
                ' the object itself. When the code is unchanged, only the cache is swapped, with
                ' no notification.
                CodeOrganisme = If(value Is Nothing, Nothing, value.IdOrganisme)
                _Organisme = value
            End Set
        End Property

#End Region ' Propriétés

    End Class

End Namespace
