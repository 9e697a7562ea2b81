Imports System.Runtime.Serialization
Imports GallaTor.FastSerializer
Imports GallaTor.Objets.Core

Namespace InterServices.Objets

    ''' <summary>
    ''' A third party (farmer, herd ...): its identifier, names and municipality. The kinds of tiers
    ''' derive from it (Arsoe.Cheptel) and fill these fields from their rows.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class Tiers
        Inherits DataEntity

#Region " Champs "

        ''' <summary>
        ''' Filled by derived classes from their own rows; the base constructors leave them Nothing.
        ''' The string properties below turn Nothing into an empty string, while NumeroTiers returns
        ''' it as is.
        ''' </summary>
        Protected _NumeroTiers As IdentifiantTiers
        Protected _Denomination As String
        Protected _DenominationCourte As String
        Protected _Commune As String

#End Region

#Region " Constructeurs "

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' Passes the row and its position to DataEntity. The four fields above are not read here.
        ''' </summary>
        Protected Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

#Region " Sérialisation "

        ''' <summary>
        ''' Writes the base data first, then the four fields in a fixed order that
        ''' InternalDeserializeOwnedData reads back one for one. A new field must go at the same
        ''' position in both methods.
        ''' </summary>
        Protected Overrides Sub InternalSerializeOwnedData(writer As SerializationWriter, context As Object)
            MyBase.InternalSerializeOwnedData(writer, context)
            writer.WriteObject(_NumeroTiers)
            writer.WriteObject(_Denomination)
            writer.WriteObject(_DenominationCourte)
            writer.WriteObject(_Commune)
        End Sub

        Protected Overrides Sub InternalDeserializeOwnedData(reader As SerializationReader, context As Object)
            MyBase.InternalDeserializeOwnedData(reader, context)
            ' Reads in write order. A stream written in another order fails the IdentifiantTiers
            ' cast, or swaps the strings without any error.
            _NumeroTiers = CType(reader.ReadObject(), IdentifiantTiers)
            _Denomination = CType(reader.ReadObject(), String)
            _DenominationCourte = CType(reader.ReadObject(), String)
            _Commune = CType(reader.ReadObject(), String)
        End Sub

#End Region

#Region " Propriétés "

        Public ReadOnly Property NumeroTiers As IdentifiantTiers
            Get
                Return _NumeroTiers
            End Get
        End Property

        ''' <summary>The number alone (a herd's starts with its department).</summary>
        Public ReadOnly Property IdentifiantTiers As String
            Get
                ' Returns the raw number from ToString. FormattedNumeroTiers goes through the
                ' overridable IdentifiantTiersFormatted, so a derived identifier can change the
                ' printed form without changing this one.
                Return If(_NumeroTiers Is Nothing, String.Empty, _NumeroTiers.ToString())
            End Get
        End Property

        Public ReadOnly Property FormattedNumeroTiers As String
            Get
                Return If(_NumeroTiers Is Nothing, String.Empty, _NumeroTiers.IdentifiantTiersFormatted)
            End Get
        End Property

        Public ReadOnly Property DenominationTiers As String
            Get
                Return If(_Denomination, String.Empty)
            End Get
        End Property

        Public ReadOnly Property DenominationCourteTiers As String
            Get
                Return If(_DenominationCourte, String.Empty)
            End Get
        End Property

        Public Overridable ReadOnly Property Commune As String
            Get
                Return If(_Commune, String.Empty)
            End Get
        End Property

        Public ReadOnly Property CommuneTiers As String
            Get
                ' Goes through the overridable Commune, so a derived class that overrides it
                ' changes both properties.
                Return Commune
            End Get
        End Property

#End Region

    End Class

End Namespace
