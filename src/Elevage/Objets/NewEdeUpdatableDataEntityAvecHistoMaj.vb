' Abstract base for SqlServerUpdatableDataEntityAvecHistoMaj subclasses, paired with
' NewBaseEdeUpdatableDataEntityAvecHistoMajCollection. Its constructors forward to the base
' unchanged, and UpdateDataWorker is NotOverridable and returns NewEdeDataWorker.NewInstance, so
' every subclass saves through that worker. DebuggerStepThrough makes the debugger step over these
' members.
Imports System.Runtime
Imports Lordaren.Data
Imports GallaTor.Data
Imports GallaTor.Objets.Core.SqlServer

Namespace Elevage.Objets

    <Serializable()>
    <DebuggerStepThrough()>
    Public MustInherit Class NewEdeUpdatableDataEntityAvecHistoMaj
        Inherits SqlServerUpdatableDataEntityAvecHistoMaj

#Region "Constructeurs"

        Protected Sub New()
        End Sub

        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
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
