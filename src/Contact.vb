''' <summary>
''' A contact between two parts, each named by its path in the structure.
''' </summary>
Public Class Contact
    Public Part1 As String
    Public Part2 As String
End Class
