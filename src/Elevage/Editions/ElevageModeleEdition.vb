Option Explicit On
Option Infer Off
Option Strict On

Imports GallaTor.Objets.References
Imports GallaTor.Objets.Editions
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer

Namespace Elevage.Editions

    ''' <summary>
    ''' Model d'édition BaseModeleEdition permettant de spécifier selon quels
    ''' critères une édition sera filtrée pour génération.
    ''' </summary>
    ''' <remarks>
    ''' <para>Un modèle d'édition est en fait un document préparamétré qui peut être généré
    ''' en un seul click.</para>
    ''' <para>Par exemple, l'envoi annuel de "virements bancaires" serait un modèle
    ''' d'édition pour peu que tous les critères de sélection soient correctement saisis
    ''' afin que le tableau ainsi généré ne contienne QUE les virements portant sur les
    ''' tiers, comptes et dossiers ayant été validés par l'utilisateur. En effet, nous
    ''' savons bien que nous ne pouvons pas effectuer un virement bancaire pour tous les
    ''' dossiers ou collaborateurs : la tolérance vis-à-vis des erreurs est quasiment
    ''' nulle dans ce domaine et nous devons donc VALIDER systématiquement tout envoi.
    ''' Si l'utilisateur a des critères précis qui permettent de garantir que toutes les
    ''' demandes de virements bancaires dans le fichier seront toujours dans l'ordre
    ''' voulu, alors il suffit de créer un modèle de ce document. Quand vient le temps
    ''' d'effectuer les règlements bancaires de façon automatisée, il suffit donc de
    ''' générer le modèle "virements bancaires" et la liste des lignes est sélectionnée
    ''' sans aucune possibilité d'erreur humaine. L'utilisateur a simplement à vérifier
    ''' le nombre de lignes et le montant total. </para>
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class ElevageModeleEdition
        Inherits BaseModeleEdition
        Implements IElevageCapaciteEdition

#Region " Champs privés "

        ''' <summary>
        ''' These fields are set only by the public constructor or by deserialization, and no
        ''' property exposes a setter.
        ''' </summary>
        Private _TypeDocument As TypeDocEdit
        Private _CodeOrganisme As String
        Private _Annees As AnneeCollection

#End Region

#Region " Constructeurs "

        Public Sub New(ByVal capaciteModele As IElevageCapaciteEdition)

            ' Visual Basic requires the base constructor call first, so a null capability reaches
            ' BaseModeleEdition before the null check below runs.
            MyBase.New(capaciteModele)
            ArgumentNullException.ThrowIfNull(capaciteModele, NameOf(capaciteModele))
            With capaciteModele
                _TypeDocument = .TypeDocument
                _CodeOrganisme = .CodeOrganisme
                _Annees = .Annees
            End With
        End Sub

        ''' <summary>
        ''' The own fields are not read here; only the base constructor runs.
        ''' </summary>
        Private Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            MyBase.New(info, context)
        End Sub

#End Region

#Region " Sérialisation "

        <System.Security.SecurityCritical()>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)

            MyBase.GetObjectData(info, context)
        End Sub

#End Region

#Region " Implémentation de l'interface "

        ''' <summary>
        ''' Cette méthode est utilisée en interne par la méthode GetObjectData() ainsi que
        ''' par toutes les méthodes Serialize() (instance ou Shared) pour sérialiser les
        ''' données internes de l'objet. 
        ''' </summary>
        ''' <param name="writer">Le SerializationWriter utilisé pour sérialiser
        ''' l'objet.</param>
        ''' <remarks>
        ''' <para>La méthode WriteData() ne sérialise que les données PROPRES à cet objet.
        ''' Il lui est interdit de sérialiser les données de la base ou de toute classe de niveau
        ''' supérieur.</para>
        ''' <para>Si le type sérialisé possède un type de membre complexe comme un ArrayList, une
        ''' Hashtable ou mieux : un BaseEntityCollection(OfT) ou BaseNavigatorCollection(Of T, Tc), utilisez
        ''' la méthode générique <see cref="SerializationWriter.WriteGenericIFastSerializable" /> ou
        ''' <see cref="SerializationWriter.WriteGenericIFastCloneable"/> pour sérialiser le membre complexe
        ''' Collection. Seule cette méthode gérera correctement les cas où la Collection contient un objet
        ''' parent et ses enfants ou deux parents possédant des enfants communs.</para>
        ''' </remarks>
        Protected Overrides Sub InternalSerializeOwnedData(ByVal writer As SerializationWriter, ByVal context As Object)

            ArgumentNullException.ThrowIfNull(writer, NameOf(writer))
            MyBase.InternalSerializeOwnedData(writer, context)
            With writer
                ' The document type is stored as its integer value, so renumbering TypeDocEdit
                ' members changes the meaning of templates already serialized. Adding, removing or
                ' reordering a field here needs the same change in InternalDeserializeOwnedData.
                .WriteOptimized(CInt(_TypeDocument))
                .WriteOptimized(_CodeOrganisme)
                .WriteObject(_Annees)
            End With
        End Sub

        ''' <summary>
        ''' Cette méthode est utilisée en interne par toutes les méthodes Deserialize()
        ''' (instance ou Shared) pour sérialiser les données internes de l'objet. 
        ''' </summary>
        ''' <param name="reader">Le SerializationReader utilisé pour désérialiser
        ''' l'objet.</param>
        ''' <remarks>
        ''' <para>Cette méthode est appelée APRÈS avoir créé un nouvel objet.</para>
        ''' <para>Si le type sérialisé possède un type de membre complexe comme un ArrayList, une
        ''' Hashtable ou mieux : un BaseEntityCollection(OfT) ou BaseNavigatorCollection(Of T, Tc), utilisez
        ''' la méthode générique <see cref="SerializationReader.ReadGenericIFastSerializable" /> pour
        ''' désérialiser le membre complexe Collection. Seule cette méthode gérera correctement les cas où la
        ''' Collection contient un objet parent et ses enfants ou deux parents possédant des enfants communs.</para>
        ''' </remarks>
        Protected Overrides Sub InternalDeserializeOwnedData( _
            ByVal reader As SerializationReader, ByVal context As Object)

            ArgumentNullException.ThrowIfNull(reader, NameOf(reader))
            MyBase.InternalDeserializeOwnedData(reader, context)
            With reader
                ' These reads must mirror the writes in InternalSerializeOwnedData: base data
                ' first, then type, organisation code and years, in that order. CType accepts an
                ' integer that matches no TypeDocEdit member without error.
                _TypeDocument = CType(.ReadOptimizedInt32, TypeDocEdit)
                _CodeOrganisme = .ReadOptimizedString
                _Annees = CType(.ReadObject, AnneeCollection)
            End With
        End Sub

        Public ReadOnly Property TypeDocument As TypeDocEdit Implements IElevageCapaciteEdition.TypeDocument
            Get
                Return _TypeDocument
            End Get
        End Property

        Public ReadOnly Property CodeOrganisme As String Implements IElevageCapaciteEdition.CodeOrganisme
            Get
                Return _CodeOrganisme
            End Get
        End Property

        Public ReadOnly Property Annees As AnneeCollection Implements IElevageCapaciteEdition.Annees
            Get
                Return _Annees
            End Get
        End Property

#End Region

    End Class

End Namespace
