' Plain data holder pairing a requirement's name and priority text with a numeric coefficient;
' nothing here validates the values.
#Disable Warning IDE1006 ' Nomenclature Styles

Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar
Imports INNOVATOR4LibLib

Imports System.Security.Policy

Imports System.Drawing.Drawing2D


Public Class Requirement
    Public Name As String
    Public Priority As String
    ''' <summary>
    ''' Starts at 0 until set, and is not computed from Priority here.
    ''' </summary>
    Public Coef As Double
End Class

#Enable Warning IDE1006 ' Nomenclature Styles
