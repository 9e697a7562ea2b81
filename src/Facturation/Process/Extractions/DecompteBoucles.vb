Namespace Facturation.Process.Extractions

  ''' <summary>
  ''' Number of bovine ear tags of a herd over a period, by kind: conventional N98 and R2,
  ''' electronic N10 and R2 by HDX or FDX technology.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class DecompteBoucles
    Public Property NombreN98 As Integer
    Public Property NombreR2Conv As Integer
    Public Property NombreN10Hdx As Integer
    Public Property NombreN10Fdx As Integer
    Public Property NombreR2Hdx As Integer
    Public Property NombreR2Fdx As Integer
  End Class

End Namespace
