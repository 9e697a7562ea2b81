' Abstract base for collections of NewEdeUpdatableDataEntityAvecHistoMaj items. UpdateDataWorker
' is NotOverridable and returns NewEdeDataWorker.NewInstance, so derived collections cannot
' replace the update worker. Both constructors, including the serialization one, are protected, so
' only subclasses create instances. DebuggerStepThrough makes the debugger step over these
' members.
Option Explicit On
Option Infer Off
Option Strict On

Imports System.Runtime
Imports Lordaren.Data
Imports GallaTor.Data
Imports GallaTor.Objets.Core

Namespace Elevage.Objets

    <Serializable()>
    <DebuggerStepThrough()>
    Public MustInherit Class NewBaseEdeUpdatableDataEntityAvecHistoMajCollection(Of T As NewEdeUpdatableDataEntityAvecHistoMaj)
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

        Protected Overrides NotOverridable ReadOnly Property UpdateDataWorker As DBWorker
            Get
                Return NewEdeDataWorker.NewInstance
            End Get
        End Property

#End Region ' Méthodes d'accès à la base de données

    End Class

End Namespace
