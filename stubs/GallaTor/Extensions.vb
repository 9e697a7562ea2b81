' Stand-in for the GallaTor framework (outside code, not served by any registry), written from its callers in src/.
Imports System.Globalization
Imports System.IO.Abstractions
Imports System.Runtime.CompilerServices

Namespace GallaTor.Extensions

    Public Module StringExtensions

        ''' <summary>String.Format avec la culture invariante.</summary>
        <Extension()>
        Public Function ToFormatInvariant(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.InvariantCulture, format, args)
        End Function

        ''' <summary>String.Format avec la culture courante.</summary>
        <Extension()>
        Public Function ToFormat(format As String, ParamArray args As Object()) As String
            Return String.Format(CultureInfo.CurrentCulture, format, args)
        End Function

        ''' <summary>Les longueur derniers caractères (la chaîne entière si elle est plus courte ; vide pour Nothing).</summary>
        <Extension()>
        Public Function Right(value As String, longueur As Integer) As String
            If longueur < 0 Then Throw New ArgumentOutOfRangeException(NameOf(longueur))
            If value Is Nothing Then Return String.Empty
            Return If(value.Length <= longueur, value, value.Substring(value.Length - longueur))
        End Function

        ''' <summary>Texte prêt à imprimer : vide pour Nothing, fins de ligne unifiées, espaces de fin de ligne retirés.</summary>
        <Extension()>
        Public Function ToPrintString(value As String) As String
            If value Is Nothing Then Return String.Empty
            Dim lignes As String() = value.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
            Return String.Join(Environment.NewLine, lignes.Select(Function(l) l.TrimEnd()))
        End Function

    End Module

    Public Module Int32Extensions

        ''' <summary>Chiffres seuls, culture invariante ("1234").</summary>
        <Extension()>
        Public Function ToNumberInvariantString(value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Nombre avec séparateur de milliers de la culture courante ("1 234" en français).</summary>
        <Extension()>
        Public Function ToNumberString(value As Integer) As String
            Return value.ToString("N0", CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Nombre complété à gauche par des zéros sur nombreChiffres chiffres (7.ToNumberFixedString(4) = "0007").</summary>
        <Extension()>
        Public Function ToNumberFixedString(value As Integer, nombreChiffres As Integer) As String
            Return value.ToString("D" & nombreChiffres.ToString(CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Format personnalisé .NET ("00 000 000" donne "01 234 567").</summary>
        <Extension()>
        Public Function ToCustomString(value As Integer, format As String) As String
            Return value.ToString(format, CultureInfo.CurrentCulture)
        End Function

    End Module

    Public Module NumberExtensions

        <Extension()>
        Public Function ToNumberString(value As Byte) As String
            Return value.ToString("N0", CultureInfo.CurrentCulture)
        End Function

        ''' <summary>Montant en euros avec decimales décimales, culture courante ("1 234,50 €").</summary>
        <Extension()>
        Public Function ToCurrencyString(value As Decimal, decimales As Integer) As String
            Return value.ToString("N" & decimales.ToString(CultureInfo.InvariantCulture), CultureInfo.CurrentCulture) & " €"
        End Function

        ''' <summary>Arrondi commercial (0,5 s'arrondit en s'éloignant de zéro) à decimales décimales.</summary>
        <Extension()>
        Public Function Arrondi(value As Decimal, decimales As Integer) As Decimal
            Return Math.Round(value, decimales, MidpointRounding.AwayFromZero)
        End Function

    End Module

    Public Module FileInfoExtensions

        ''' <summary>Dossier parent du fichier : 0 = son dossier, 1 = le dossier au-dessus... Nothing au-delà de la racine.</summary>
        <Extension()>
        Public Function GetParentDirectory(file As IFileInfo, niveau As Integer) As IDirectoryInfo
            ArgumentNullException.ThrowIfNull(file)
            If niveau < 0 Then Throw New ArgumentOutOfRangeException(NameOf(niveau))
            Dim dossier As IDirectoryInfo = file.Directory
            For i As Integer = 1 To niveau
                If dossier Is Nothing Then Exit For
                dossier = dossier.Parent
            Next
            Return dossier
        End Function

        ''' <summary>
        ''' Chemin abrégé aux nombreDossiers derniers dossiers et au nom du fichier, précédé de "..." s'il en manque
        ''' ("...\2024\S05\mvt.csv") ; le chemin complet s'il est assez court ; vide pour Nothing.
        ''' </summary>
        <Extension()>
        Public Function ToEllipsedString(file As IFileInfo, nombreDossiers As Integer) As String
            If file Is Nothing Then Return String.Empty
            If nombreDossiers < 0 Then Throw New ArgumentOutOfRangeException(NameOf(nombreDossiers))
            Dim separateur As Char = file.FileSystem.Path.DirectorySeparatorChar
            Dim parties As New List(Of String) From {file.Name}
            Dim dossier As IDirectoryInfo = file.Directory
            For i As Integer = 1 To nombreDossiers
                If dossier Is Nothing Then Return file.FullName
                parties.Insert(0, dossier.Name)
                dossier = dossier.Parent
            Next
            If dossier Is Nothing Then Return file.FullName
            Return "..." & separateur & String.Join(separateur, parties)
        End Function

    End Module

End Namespace
