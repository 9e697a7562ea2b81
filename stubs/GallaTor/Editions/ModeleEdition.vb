' Stand-in for the GallaTor framework (GallaTor.Objets.Editions: edition templates), outside code
' that no registry serves: only the members that src/ calls, written from its callers.
Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core

Namespace GallaTor.Objets.Editions

    ''' <summary>What a template is: its id, its title, whether lists show it, the mailing it loads.</summary>
    Public Interface ICapaciteEdition
        ReadOnly Property Id As Int32
        ReadOnly Property Titre As String
        ReadOnly Property ShowInList As Boolean
        ReadOnly Property TypePublipostage As Type
    End Interface

    ''' <summary>An edition template: a mailing set up once, loaded in one click.</summary>
    <Serializable()>
    Public MustInherit Class BaseModeleEdition
        Inherits BaseEntity
        Implements ICapaciteEdition

        Private _Id As Int32
        Private _Titre As String
        Private _ShowInList As Boolean
        Private _TypePublipostage As Type

        Protected Sub New(capacite As ICapaciteEdition)
            ArgumentNullException.ThrowIfNull(capacite)
            _Id = capacite.Id
            _Titre = capacite.Titre
            _ShowInList = capacite.ShowInList
            _TypePublipostage = capacite.TypePublipostage
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteOptimized(_Id)
            writer.WriteOptimized(_Titre)
            writer.Write(_ShowInList)
            writer.WriteOptimized(_TypePublipostage?.AssemblyQualifiedName)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            _Id = reader.ReadOptimizedInt32()
            _Titre = reader.ReadOptimizedString()
            _ShowInList = reader.ReadBoolean()
            Dim typeName As String = reader.ReadOptimizedString()
            _TypePublipostage = If(typeName Is Nothing, Nothing, Type.GetType(typeName, True))
        End Sub

        Public ReadOnly Property Id As Int32 Implements ICapaciteEdition.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Titre As String Implements ICapaciteEdition.Titre
            Get
                Return _Titre
            End Get
        End Property

        Public ReadOnly Property ShowInList As Boolean Implements ICapaciteEdition.ShowInList
            Get
                Return _ShowInList
            End Get
        End Property

        ''' <summary>The mailing (a BasePublipostage) that this template loads.</summary>
        Public ReadOnly Property TypePublipostage As Type Implements ICapaciteEdition.TypePublipostage
            Get
                Return _TypePublipostage
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return _Titre
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Modèle d'édition"
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return _Titre
        End Function

    End Class

    ''' <summary>A list of templates (not stored).</summary>
    <Serializable()>
    Public Class BaseModeleEditionCollection(Of T As BaseModeleEdition)
        Inherits BaseEntityCollection(Of T)

        Public Sub New()
        End Sub

        Public Sub New(queryResult As IEnumerable(Of T))
            InitializeCollection(queryResult)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

    ''' <summary>Templates by id (not stored).</summary>
    <Serializable()>
    Public Class BaseModeleEditionDictionary(Of T As BaseModeleEdition)
        Inherits Dictionary(Of Int32, T)

        Public Sub New()
        End Sub

        Public Sub New(queryResult As IEnumerable(Of T))
            For Each modele As T In queryResult
                Add(modele.Id, modele)
            Next
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
