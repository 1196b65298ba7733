' Renders tool strips in the professional style, taking every colour from a SetColors colour
' table.
Imports System.Windows.Forms
Imports XYZDifferences.CustomColors

Public Class ButtonStripRenderer
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
        ' The base renderer reads its colours from this table.
        MyBase.New(New SetColors())
    End Sub
End Class
