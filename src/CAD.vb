''' <summary>
''' One CAD of a version structure, as GetVersionStructure lists it for the completeness report.
''' </summary>
Public Class CAD
    ''' <summary>
    ''' The path "Root / Ref (Inst) / …" of the CAD in the structure.
    ''' </summary>
    Public Name As String
    Public Version As String
    Public Surface As Decimal
    Public IsPart As Boolean
    ''' <summary>
    ''' Set by FillCompareSheet when the CAD is matched in the other version.
    ''' </summary>
    Public Check As Boolean
    Public Coef As Double
    Public Reqs As New List(Of Requirement)
End Class
