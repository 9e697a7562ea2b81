' Extends the base invoice with two read-only text properties taken from the invoice's third party
' when it is a sector-type cheptel: the active dairy unit's sector number and its controller name.
' Both are derived from Tiers, so the change-notification hooks raise changing and changed events
' for them whenever Tiers changes, before handing the name on to the base hooks. Serialization and
' copying add no state of their own and defer entirely to the base Facture.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GallaTor.Objets.Core
Imports GallaTor.Objets.Types
Imports Lordaren.Facturation.Objets
Imports Lordaren.Facturation.Objets.Extractions
Imports Lordaren.Core.Entities
Imports Lordaren.Elevage.Objets.Arsoe

Namespace Facturation.Objets


    ''' <summary>
    ''' Représente les méta-données d'une <c>Facture</c> de cotisation.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class FactureElevage
        Inherits Facture
        Implements ICopyable(Of FactureElevage)

        ' ------------------------------------------------------------------------
        '   Constructeur public par défaut.
        ' ------------------------------------------------------------------------
#Region " Constructeur public par défaut "

        Public Sub New()
            MyBase.New()
        End Sub

#End Region

        ' ------------------------------------------------------------------------
        '   Constructeur privé (Codebehind).
        '       Constructeur vide.
        ' ------------------------------------------------------------------------
#Region " Constructeur privé (Codebehind) "

        Private Sub New(dRow As DataRow, rowPosition As Integer)
            MyBase.New(dRow, rowPosition)
        End Sub

#End Region

        ' ------------------------------------------------------------------------
        '   Constructeur de désérialisation.
        '       => Constructeur vide.
        ' ------------------------------------------------------------------------
#Region " Constructeur de désérialisation "

        ''' <summary>
        ''' Deserialization constructor expected by the ISerializable pattern; it restores only what
        ''' the base class stored.
        ''' </summary>
        Private Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)
        End Sub

#End Region

        ' ------------------------------------------------------------------------
        '   Méthode de sérialisation
        '       => Rien de spécifique.
        ' ------------------------------------------------------------------------
#Region " Méthode de sérialisation (ISerializable) "

        ''' <summary>
        ''' Writes only the base state, so a serialization round trip keeps exactly the fields
        ''' Facture handles.
        ''' </summary>
        <Security.SecurityCritical>
        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)
        End Sub

#End Region


#Region " Méthode(s) public(s) (ICopyable) "

        ' ------------------------------------------------------------------------
        '   METHODE : Copy
        '       => Copie un objet de ce type.
        ' ------------------------------------------------------------------------
        Public Shadows Function Copy() As FactureElevage Implements ICopyable(Of FactureElevage).Copy
            ' Shadows hides the base Copy so it can return the concrete type. The cast succeeds
            ' only if CopyCore produces a FactureElevage; otherwise it throws
            ' InvalidCastException.
            Return DirectCast(MyBase.CopyCore(), FactureElevage)

        End Function

#End Region

#Region " Overrides "

        ' ------------------------------------------------------------------------
        '   Méthodes protégées.
        '       => Notification des propriétés calculées spécifiques à cette classe.
        ' ------------------------------------------------------------------------
#Region " Others Functions (INotifyPropertyChanged-PropertyChanging) "

        Protected Overrides Sub AfterPropertyChanging(propName As String)

            Select Case propName
                Case NameOf(Tiers)
                    ' When Tiers is about to change, the two derived properties are announced as
                    ' changing too, because their values are read from Tiers.
                    MyBase.OnPropertyChanging({NameOf(CheptelNumeroSecteurCL), NameOf(CheptelNomControleurSecteurCL)})
            End Select

            ' The base hook runs after the class-specific names, for every property name including
            ' Tiers.
            MyBase.AfterPropertyChanging(propName)
        End Sub

        Protected Overrides Sub AfterPropertyChanged(propName As String)

            Select Case propName
                Case NameOf(Tiers)
                    ' Mirrors the changing hook once Tiers has changed, raised through
                    ' OnPropertyChangedWithKeepDatastate so listeners re-read both derived values.
                    MyBase.OnPropertyChangedWithKeepDatastate({NameOf(CheptelNumeroSecteurCL), NameOf(CheptelNomControleurSecteurCL)})
            End Select

            MyBase.AfterPropertyChanged(propName)
        End Sub

#End Region

#Region " Spécifique Cheptel "

        Public ReadOnly Property CheptelNumeroSecteurCL() As String
            Get
                ' Any third party that is not of type Secteur yields an empty string. Tiers must
                ' not be Nothing here, or reading NumeroTiers throws.
                If Me.Tiers.NumeroTiers.TypeTiers <> TypeTiersEnum.Secteur Then Return String.Empty
                ' Assumes a Secteur-type third party is a Cheptel; otherwise CType throws
                ' InvalidCastException. A missing active dairy unit also gives an empty string.
                With CType(Me.Tiers, Cheptel)
                    Return If(.UniteLaitiereActive Is Nothing, String.Empty, .UniteLaitiereActive.NumSecteur)
                End With
            End Get
        End Property

        Public ReadOnly Property CheptelNomControleurSecteurCL() As String
            Get
                ' Same guard and cast as CheptelNumeroSecteurCL, returning the controller name
                ' instead of the sector number.
                If Me.Tiers.NumeroTiers.TypeTiers <> TypeTiersEnum.Secteur Then Return String.Empty
                With CType(Me.Tiers, Cheptel)
                    Return If(.UniteLaitiereActive Is Nothing, String.Empty, .UniteLaitiereActive.NomControleur)
                End With
            End Get
        End Property

#End Region

#End Region

    End Class

End Namespace
