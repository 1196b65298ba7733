Imports Autodesk.AutoCAD.Geometry
Public Class Calculations

    ''' <summary>
    ''' Returns the difference between two values in millimetres, centimetres or metres
    ''' </summary>
    Public Shared Function GetDifference(designValue As Double, surveyValue As Double, units As Int16) As String
        Dim distance As String = Nothing
        Select Case units
            Case 1000 ' int to string (millimetres)
                ' Rounding to 3 decimals and then scaling gives a whole number. For 10.1234
                ' against 10.1: 0.0234, then 0.023, then 23. ToString here uses the current
                ' culture.
                distance = (Math.Round(Math.Abs(designValue - surveyValue), 3) * units).ToString()
            Case 100 ' int to string (centimetres)
                ' Rounding to 2 decimals and then scaling: 0.0234 becomes 0.02, then 2.
                distance = (Math.Round(Math.Abs(designValue - surveyValue), 2) * units).ToString()
            Case 1 ' string with 3 decimal places
                distance = Math.Round(Math.Abs(designValue - surveyValue), 3).ToString("F3", System.Globalization.CultureInfo.InvariantCulture)
            ' Any other units value is treated like 1.
            Case Else
                distance = Math.Round(Math.Abs(designValue - surveyValue), 3).ToString("F3", System.Globalization.CultureInfo.InvariantCulture)
        End Select
        Return distance
    End Function

    ''' <summary>
    ''' Returns the 2D difference between two points in millimetres, centimetres or metres
    ''' </summary>
    Public Shared Function GetDifference(designPt As Point3d, surveyPt As Point3d, units As Int16) As String
        Dim distance As String = Nothing
        Dim From2d As New Autodesk.AutoCAD.Geometry.Point2d(designPt.X, designPt.Y)
        Dim To2d As New Autodesk.AutoCAD.Geometry.Point2d(surveyPt.X, surveyPt.Y)
        Select Case units
            Case 1000 ' int to string (millimetres)
                ' Only X and Y are measured; the heights are ignored.
                distance = (Math.Round(From2d.GetDistanceTo(To2d), 3) * units).ToString()
            Case 100 ' int to string (centimetres)
                distance = (Math.Round(From2d.GetDistanceTo(To2d), 2) * units).ToString()
            Case 1 ' string with 3 decimal places
                distance = Math.Round(From2d.GetDistanceTo(To2d), 3).ToString("F3", System.Globalization.CultureInfo.InvariantCulture)
            Case Else
                distance = Math.Round(From2d.GetDistanceTo(To2d), 3).ToString("F3", System.Globalization.CultureInfo.InvariantCulture)
        End Select
        Return distance
    End Function

    ''' <summary>
    ''' Gets the angle of a line.
    ''' </summary>
    ''' <returns>The angle of the line in radians.</returns>
    Public Shared Function GetVectorAngle(aPt As Point3d, bPt As Point3d) As Double
        Dim aPt2d As New Autodesk.AutoCAD.Geometry.Point2d(aPt.X, aPt.Y)
        Dim bPt2d As New Autodesk.AutoCAD.Geometry.Point2d(bPt.X, bPt.Y)
        ' Z is ignored. The angle is measured counterclockwise from +X, in [0, 2π).
        Return aPt2d.GetVectorTo(bPt2d).Angle
    End Function

    ''' <summary>
    ''' Returns a sign number identifying which side of the line the point appears on
    ''' </summary>
    ''' <returns>-1 = clock wise, 0 = on line, 1 = counter clockwise / left</returns>
    Public Shared Function GetPointSide(aPt As Point3d, bPt As Point3d, pt As Point3d) As SByte
        ' This is the 2D cross product of ab and a-to-pt. For a=(0,0), b=(1,0), pt=(0,1) it is 1
        ' (left). Zero comes only from exact collinearity.
        GetPointSide = CSByte(Math.Sign((bPt.X - aPt.X) * (pt.Y - aPt.Y) - (bPt.Y - aPt.Y) * (pt.X - aPt.X)))
    End Function

    ''' <summary>
    ''' Gets the intersecting point of the provided line and another line (P)
    ''' that intersects the provided line and the target point (O)
    ''' </summary>
    ''' <remarks>Formula Source: http://www.vitutor.com/geometry/distance/point_line.html</remarks>
    Public Shared Function GetBaseOfPerpendicular(aPt As Point3d, bPt As Point3d, pPt As Point3d) As Point3d
        ' K is the cross product divided by the squared length of ab, so a and b must differ. For
        ' a=(0,0), b=(2,0), p=(1,3): K = -6/4 = -1.5, and the result is (1,0,0).
        Dim K As Double = ((bPt.Y - aPt.Y) * (pPt.X - aPt.X) - (bPt.X - aPt.X) * (pPt.Y - aPt.Y)) / (Math.Pow((bPt.Y - aPt.Y), 2) + Math.Pow((bPt.X - aPt.X), 2))
        Dim x As Double = pPt.X - K * (bPt.Y - aPt.Y)
        Dim y As Double = pPt.Y + K * (bPt.X - aPt.X)
        ' Z is always 0, whatever the input heights are.
        Return New Point3d(x, y, 0)
    End Function

    ''' <summary>
    ''' Takes a provided line and creates a point at the base of a perpendicular line originating from the target point
    ''' </summary>
    Public Shared Function GetFakePerpendicularPoint(aPt As Point3d, bPt As Point3d, oPt As Point3d) As Point3d
        Dim lineAngle As Double = GetVectorAngle(aPt, bPt)
        ' The angle lies in [0, 2π), so the turned angle always falls within [π/2, 3π/2]. The
        ' offset therefore never has a positive X component.
        If lineAngle > Math.PI Then
            lineAngle -= Math.PI / 2
        Else
            lineAngle += Math.PI / 2
        End If
        Dim distance As Double = 1
        ' The point is one drawing unit from oPt and keeps oPt's height.
        Return New Point3d(oPt.X + distance * Math.Cos(lineAngle), oPt.Y + distance * Math.Sin(lineAngle), oPt.Z)
    End Function

    ''' <summary>
    ''' Gets the sign of the difference. negative(-1) or Positive(+1) 
    ''' </summary>
    Public Shared Function GetSignOfPlaneDifference(designValue As Double, surveyValue As Double) As SByte
        Dim sign As SByte = CSByte(Math.Sign(surveyValue - designValue))
        ' A zero difference counts as positive, so this never returns 0.
        If sign = 0 Then
            sign = 1
        End If
        Return sign
    End Function

    ''' <summary>
    ''' Used to create the Zero Line text
    ''' </summary>
    Public Shared Function GetSignOfZDifference(designValue As Double, surveyValue As Double, units As Int16) As String
        Dim difference As Double
        Dim signString As String = Nothing
        Select Case units
            Case 1000
                difference = Math.Round(surveyValue - designValue, 3) * units
            Case 100
                difference = Math.Round(surveyValue - designValue, 2) * units
            Case 1
                difference = Math.Round(surveyValue - designValue, 3)
            Case Else
                difference = Math.Round(surveyValue - designValue, 3)
        End Select
        ' The sign is taken after rounding, so small differences read as "~". With units 100,
        ' 0.004 rounds to 0.00. A NaN difference leaves the result Nothing.
        If difference < 0 Then
            signString = "-"
        ElseIf difference > 0 Then
            signString = "+"
        ElseIf difference = 0 Then
            signString = "~"
        End If
        Return signString
    End Function

    ''' <summary>
    ''' Identifies the color of an object based on the calculated tolerance settings
    ''' </summary>
    ''' <param name="designValue">The value of the design point</param>
    ''' <param name="surveyValue">The value of the survey point</param>
    ''' <param name="units">The scale factor of the result: 1000, 100 or 1</param>
    ''' <param name="planeToleranceValue">The value provided by the user for the find horizontal location dialog</param>
    Public Shared Function GetColorOfPlaneDifference(designValue As Double, surveyValue As Double, units As Int16, planeToleranceValue As Double) As Integer
        Dim calculatedValue As Double = Math.Abs(designValue - surveyValue)
        ' 7 is the default; 1 marks a result beyond tolerance.
        GetColorOfPlaneDifference = 7
        'number rounding
        Select Case units
            Case 1000
                calculatedValue = Math.Round(calculatedValue, 3) * units
                ' With units 1000 the tolerance is scaled without rounding. With units 100 it is
                ' rounded to 2 decimals first. With units 1 it is used as given.
                planeToleranceValue = (planeToleranceValue * units)
            Case 100
                calculatedValue = Math.Round(calculatedValue, 2) * units
                planeToleranceValue = (Math.Round(planeToleranceValue, 2)) * units
            Case 1
                calculatedValue = Math.Round(calculatedValue, 3)
            Case Else
                calculatedValue = Math.Round(calculatedValue, 3)
        End Select
        ' The test is strict, so a value equal to the tolerance stays 7. With units 100, 0.034
        ' becomes 3, and a tolerance of 0.03 also becomes 3, so the result is 7.
        ' The scaled tolerance is rounded like the value, as 0.57 × 100 gives 56.99999999999999.
        If Math.Round(Math.Abs(calculatedValue), 3) > Math.Round(planeToleranceValue, 3) Then
            GetColorOfPlaneDifference = 1
        End If
    End Function

    ''' <summary>
    ''' Gets the color of a 2D position. These points represent either a point or the end points of a line
    ''' </summary>
    ''' <param name="tolerance">Height check for a horizontal point or the location difference check from a position point</param>
    Public Shared Function GetColorOfPlaneDifference(designPt As Point3d, surveyPt As Point3d, units As Int16, tolerance As Double) As Integer
        Dim positionFrom As New Autodesk.AutoCAD.Geometry.Point2d(designPt.X, designPt.Y)
        Dim positionTo As New Autodesk.AutoCAD.Geometry.Point2d(surveyPt.X, surveyPt.Y)
        Dim calculatedValue As Double = Math.Abs(positionFrom.GetDistanceTo(positionTo))
        GetColorOfPlaneDifference = 7
        'number rounding
        Select Case units
            Case 1000
                calculatedValue = Math.Round(calculatedValue, 3) * units
                tolerance = (tolerance * units)
            Case 100
                calculatedValue = Math.Round(calculatedValue, 2) * units
                tolerance = (Math.Round(tolerance, 2)) * units
            Case 1
                calculatedValue = Math.Round(calculatedValue, 3)
            Case Else
                calculatedValue = Math.Round(calculatedValue, 3)
        End Select
        ' The test is strict, so a distance exactly at the tolerance stays 7.
        If Math.Round(Math.Abs(calculatedValue), 3) > Math.Round(tolerance, 3) Then
            GetColorOfPlaneDifference = 1
        End If
    End Function

    ''' <summary>
    ''' Gets the color of the difference between two linear points used to make a line
    ''' </summary>
    ''' <param name="tolerance">The distance between the two points</param>
    Public Shared Function GetColorOfLinearDifference(designPtA As Point3d, designPtB As Point3d, surveyPtA As Point3d, surveyPtB As Point3d, units As Int16, tolerance As Double) As Integer
        Dim designPoint1 As New Autodesk.AutoCAD.Geometry.Point2d(designPtA.X, designPtA.Y)
        Dim designPoint2 As New Autodesk.AutoCAD.Geometry.Point2d(designPtB.X, designPtB.Y)
        Dim designValue As Double = Math.Abs(designPoint1.GetDistanceTo(designPoint2))
        Dim surveyPoint1 As New Autodesk.AutoCAD.Geometry.Point2d(surveyPtA.X, surveyPtA.Y)
        Dim surveyPoint2 As New Autodesk.AutoCAD.Geometry.Point2d(surveyPtB.X, surveyPtB.Y)
        Dim surveyValue As Double = Math.Abs(surveyPoint1.GetDistanceTo(surveyPoint2))
        Dim difference As Double
        GetColorOfLinearDifference = 7
        'number rounding
        Select Case units
            Case 1000
                designValue = Math.Round(designValue, 3) * units
                surveyValue = Math.Round(surveyValue, 3) * units
                tolerance = (tolerance * units)
            Case 100
                designValue = Math.Round(designValue, 2) * units
                surveyValue = Math.Round(surveyValue, 2) * units
                tolerance = (Math.Round(tolerance, 2)) * units
            Case 1
                designValue = Math.Round(designValue, 3)
                surveyValue = Math.Round(surveyValue, 3)
            Case Else
                designValue = Math.Round(designValue, 3)
                surveyValue = Math.Round(surveyValue, 3)
        End Select
        ' This compares the lengths of the two segments, not where they lie. Each length is
        ' rounded before subtracting.
        difference = Math.Abs((designValue - surveyValue))
        If difference > tolerance Then
            GetColorOfLinearDifference = 1
        End If
    End Function

    ''' <summary>
    ''' Gets the color of a value with a height
    ''' </summary>
    Public Shared Function GetColorOfZDifference(designValue As Double, surveyValue As Double, units As Int16, useTopTolerance As Boolean, topToleranceValue As Double, useBottomTolerance As Boolean, bottomToleranceValue As Double) As Integer
        Dim calculatedValue As Double = Math.Abs(designValue - surveyValue)
        GetColorOfZDifference = 7
        'number rounding
        Select Case units
            Case 1000
                calculatedValue = Math.Round(calculatedValue, 3) * units
                topToleranceValue = (topToleranceValue * units)
                bottomToleranceValue = (bottomToleranceValue * units)
            Case 100
                calculatedValue = Math.Round(calculatedValue, 2) * units
                topToleranceValue = (Math.Round(topToleranceValue, 2)) * units
                bottomToleranceValue = (Math.Round(bottomToleranceValue, 2)) * units
            Case 1
                calculatedValue = Math.Round(calculatedValue, 3)
            Case Else
                calculatedValue = Math.Round(calculatedValue, 3)
        End Select
        ' The top tolerance applies only when the survey value is above the design value. The
        ' bottom tolerance applies only when it is below. Equal values are never flagged.
        If useTopTolerance Then
            ' This uses the unrounded inputs, while calculatedValue has been rounded and scaled.
            If surveyValue > designValue Then
                If calculatedValue > topToleranceValue Then
                    GetColorOfZDifference = 1
                End If
            End If
        End If
        If useBottomTolerance Then
            If surveyValue < designValue Then
                If calculatedValue > bottomToleranceValue Then
                    GetColorOfZDifference = 1
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Gets the last vertex of a shape. If your shape isn't a rectangle, the result is wrong
    ''' </summary>
    ''' <param name="a">First Vertex</param>
    ''' <param name="b">Second Vertex</param>
    ''' <param name="c">Third Vertex</param>
    Public Shared Function GetLastVertexOfRectangle(a As Point3d, b As Point3d, c As Point3d) As Point3d
        Dim Dab As Double = (Math.Pow((b.X - a.X), 2) + Math.Pow((b.Y - a.Y), 2))
        Dim Dbc As Double = (Math.Pow((c.X - b.X), 2) + Math.Pow((c.Y - b.Y), 2))
        Dim Dca As Double = (Math.Pow((a.X - c.X), 2) + Math.Pow((a.Y - c.Y), 2))
        Dim returnPoint As Point3d
        ' Right angle at b (Dab + Dbc = Dca), so the fourth corner is a + c - b. For a=(0,0),
        ' b=(4,0), c=(4,3): 16 + 9 = 25, giving (0,3).
        If (Math.Round(Dab + Dbc, 0) = Math.Round(Dca, 0)) = True Then
            returnPoint = New Point3d(a.X + (c.X - b.X), a.Y + (c.Y - b.Y), 0)
        ElseIf (Math.Round(Dab + Dca, 0) = Math.Round(Dbc, 0)) = True Then
            returnPoint = New Point3d(b.X + (c.X - a.X), b.Y + (c.Y - a.Y), 0)
        ElseIf (Math.Round(Dca + Dbc, 0) = Math.Round(Dab, 0)) = True Then
            returnPoint = New Point3d(a.X + (b.X - c.X), a.Y + (b.Y - c.Y), 0)
        End If
        ' If no branch matched, this is the default Point3d at the origin. Z is always 0.
        Return returnPoint
    End Function

    ''' <summary>
    ''' Gets the distance between two points
    ''' </summary>
    ''' <param name="aPt">Start Point</param>
    ''' <param name="bPt">End Point</param>
    Public Shared Function GetDistanceBetweenPoints(aPt As Point3d, bPt As Point3d) As Double
        Return Math.Sqrt(Math.Pow((bPt.X - aPt.X), 2) + Math.Pow((bPt.Y - aPt.Y), 2))
    End Function
    ''' <summary>
    ''' Gets the distance between two points
    ''' </summary>
    ''' <param name="aPt">Start Point</param>
    ''' <param name="bPt">End Point</param>
    Public Shared Function GetDistanceBetweenPoints(aPt As Point2d, bPt As Point2d) As Double
        Return Math.Sqrt(Math.Pow((bPt.X - aPt.X), 2) + Math.Pow((bPt.Y - aPt.Y), 2))
    End Function
End Class
