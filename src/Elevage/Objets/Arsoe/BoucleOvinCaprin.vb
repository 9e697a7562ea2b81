Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core

Namespace Elevage.Objets.Arsoe

    ''' <summary>Layout of a list of sheep/goat tags: full number or order number alone.</summary>
    Public Enum TypeListeBoucleOvinCaprin
        NonDefini = 0
        NumComplet = 1
        NumOrdre = 2
    End Enum

    ''' <summary>Identification number (IM) of a herd for its sheep and goats.</summary>
    Public Class IndicatifOvinCaprin

        Public Sub New(numIndicatif As String)
            Me.NumIndicatif = numIndicatif
        End Sub

        Public ReadOnly Property NumIndicatif As String

    End Class

    ''' <summary>Sheep/goat tag of a herd: its indicatif and its 5-digit order number.</summary>
    <Serializable()>
    Public Class BoucleOvinCaprin
        Inherits BaseEntity

        Public Sub New(chept As Cheptel, numIndicatif As String, numOrdre As Integer)
            Me.Cheptel = chept
            Me.NumIndicatif = numIndicatif
            Me.NumOrdre = numOrdre.ToString("00000", Globalization.CultureInfo.InvariantCulture)
        End Sub

        Public ReadOnly Property Cheptel As Cheptel
        Public ReadOnly Property NumIndicatif As String
        Public ReadOnly Property NumOrdre As String

        ''' <summary>"FR 123456 00012".</summary>
        Public ReadOnly Property NumRepereFormatted As String
            Get
                Return "FR " & Me.NumIndicatif & " " & Me.NumOrdre
            End Get
        End Property

        Public Overrides ReadOnly Property IdentiteEntiteMetier As String
            Get
                Return Me.NumRepereFormatted
            End Get
        End Property

        Public Overrides ReadOnly Property TypeEntiteMetier As String
            Get
                Return "Repère ovin/caprin"
            End Get
        End Property

    End Class

    ''' <summary>Sheep/goat tags.</summary>
    <Serializable()>
    Public Class BoucleOvinCaprinCollection
        Inherits BaseEntityCollection(Of BoucleOvinCaprin)

        Public Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

    End Class

End Namespace
