Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime
Imports Lordaren.Data
Imports GallaTor.Data
Imports GallaTor.Objets.Core

Namespace Elevage.Objets

    ''' <summary>
    ''' Base for collections of NewEdeLordarenUpdatableDataEntity. DebuggerStepThrough makes the
    ''' debugger step over these members.
    ''' </summary>
    <Serializable()>
    <DebuggerStepThrough()>
    Public MustInherit Class NewBaseEdeLordarenUpdatableDataEntityCollection(Of T As NewEdeLordarenUpdatableDataEntity)
        Inherits BaseUpdatableDataEntityCollection(Of T)

#Region "Constructeurs"

        Protected Sub New()
        End Sub

#Region "Constructeur pour la sérialisation"

        Protected Sub New(info As Serialization.SerializationInfo, context As Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region ' Constructeur pour la sérialisation

#End Region ' Constructeurs

#Region "Méthodes d'accès à la base de données"

        ''' <summary>
        ''' Sealed so that every derived collection saves through NewEdeDataWorker. A subclass
        ''' cannot redirect saves.
        ''' </summary>
        Protected Overrides NotOverridable ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewEdeDataWorker.NewInstance
            End Get
        End Property

#End Region ' Méthodes d'accès à la base de données

    End Class

End Namespace
