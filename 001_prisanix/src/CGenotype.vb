''' <summary>
''' Holds two integer identifiers as a class, while TGenotype holds the same pair as a
''' copied-by-value structure.
''' </summary>
Public Class CGenotype
    Public ID1 As Integer
    Public ID2 As Integer
End Class
Public Structure TGenotype
    Public ID1 As Integer
    Public ID2 As Integer
End Structure
