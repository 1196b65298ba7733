' Stand-in for the CAD host's selection filters (Autodesk.AutoCAD.DatabaseServices.TypedValue,
' Autodesk.AutoCAD.EditorInput.SelectionFilter): the entity type and layer tests the plug-ins use.
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum DxfCode
        Start = 0
        LayerName = 8
    End Enum

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

End Namespace

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary> Keeps an entity when every value matches: the DXF name (Start) and the layer (LayerName), case-insensitive. </summary>
    Public Class SelectionFilter
        Private ReadOnly values As TypedValue()

        Public Sub New(value As TypedValue())
            values = value
        End Sub

        Friend Function Accepts(e As Entity) As Boolean
            For Each v As TypedValue In values
                Select Case CType(v.TypeCode, DxfCode)
                    Case DxfCode.Start
                        If Not String.Equals(e.DxfName, CStr(v.Value), StringComparison.OrdinalIgnoreCase) Then Return False
                    Case DxfCode.LayerName
                        If Not String.Equals(e.Layer, CStr(v.Value), StringComparison.OrdinalIgnoreCase) Then Return False
                End Select
            Next
            Return True
        End Function
    End Class

End Namespace
