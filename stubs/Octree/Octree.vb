' Stand-in for the Octree Search module (octc.dll): a real octree of points, each carrying an
' object, that finds the nearest stored point within a radius. The plug-in passes the drawing's
' extents as (Extmax.X, Extmin.X, Extmax.Y, Extmin.Y); points outside the bounds it was given
' grow the tree, so every point added is found.
Namespace OctreeSearch

    Public Class Octree

        Private Const LeafCapacity As Integer = 8

        Private Class Entry
            Public X, Y, Z As Double
            Public Item As Object
        End Class

        Private Class Node
            Public MinX, MinY, MinZ, Size As Double
            Public Depth As Integer
            Public Entries As New List(Of Entry)
            Public Children As Node()

            Public Function Contains(x As Double, y As Double, z As Double) As Boolean
                Return x >= MinX AndAlso x <= MinX + Size AndAlso y >= MinY AndAlso y <= MinY + Size AndAlso z >= MinZ AndAlso z <= MinZ + Size
            End Function

            ''' <summary> Squared distance from the point to this cube (0 inside). </summary>
            Public Function DistanceSquared(x As Double, y As Double, z As Double) As Double
                Dim dx As Double = Math.Max(0, Math.Max(MinX - x, x - (MinX + Size)))
                Dim dy As Double = Math.Max(0, Math.Max(MinY - y, y - (MinY + Size)))
                Dim dz As Double = Math.Max(0, Math.Max(MinZ - z, z - (MinZ + Size)))
                Return dx * dx + dy * dy + dz * dz
            End Function
        End Class

        Private root As Node
        Private ReadOnly minSize As Double
        Private ReadOnly maxDepth As Integer

        ''' <param name="xMax">Largest X.</param>
        ''' <param name="xMin">Smallest X.</param>
        ''' <param name="yMax">Largest Y.</param>
        ''' <param name="yMin">Smallest Y.</param>
        ''' <param name="fragment">Smallest cell size; cells are not split below it.</param>
        ''' <param name="level">Deepest level; -1 for no limit but the cell size.</param>
        ''' <param name="capacity">Expected number of points.</param>
        Public Sub New(xMax As Single, xMin As Single, yMax As Single, yMin As Single, fragment As Single, level As Single, capacity As Integer)
            Dim x0 As Double = Math.Min(xMin, xMax), x1 As Double = Math.Max(xMin, xMax)
            Dim y0 As Double = Math.Min(yMin, yMax), y1 As Double = Math.Max(yMin, yMax)
            If Double.IsInfinity(x1 - x0) OrElse Double.IsInfinity(y1 - y0) OrElse Double.IsNaN(x1 - x0) OrElse Double.IsNaN(y1 - y0) Then
                x0 = 0 : x1 = 1 : y0 = 0 : y1 = 1
            End If
            Dim size As Double = Math.Max(Math.Max(x1 - x0, y1 - y0), 1)
            root = New Node With {.MinX = x0, .MinY = y0, .MinZ = -size / 2, .Size = size}
            minSize = If(fragment > 0, fragment / 1024.0, 0.000001)
            maxDepth = If(level < 0, 64, CInt(level))
        End Sub

        ''' <summary> Stores the item at the point. </summary>
        Public Sub AddNode(x As Double, y As Double, z As Double, item As Object)
            Do While Not root.Contains(x, y, z)
                Grow(x, y, z)
            Loop
            Insert(root, New Entry With {.X = x, .Y = y, .Z = z, .Item = item})
        End Sub

        ''' <summary> Doubles the root cube toward the point. </summary>
        Private Sub Grow(x As Double, y As Double, z As Double)
            Dim r As Node = root
            Dim nx As Double = If(x < r.MinX, r.MinX - r.Size, r.MinX)
            Dim ny As Double = If(y < r.MinY, r.MinY - r.Size, r.MinY)
            Dim nz As Double = If(z < r.MinZ, r.MinZ - r.Size, r.MinZ)
            Dim bigger As New Node With {.MinX = nx, .MinY = ny, .MinZ = nz, .Size = r.Size * 2}
            Reindex(r, 1)
            Split(bigger)
            For i As Integer = 0 To 7
                Dim c As Node = bigger.Children(i)
                If c.MinX = r.MinX AndAlso c.MinY = r.MinY AndAlso c.MinZ = r.MinZ Then bigger.Children(i) = r
            Next
            root = bigger
        End Sub

        Private Shared Sub Reindex(n As Node, delta As Integer)
            n.Depth += delta
            If n.Children IsNot Nothing Then
                For Each c As Node In n.Children
                    Reindex(c, delta)
                Next
            End If
        End Sub

        Private Shared Sub Split(n As Node)
            Dim h As Double = n.Size / 2
            n.Children = New Node(7) {}
            For i As Integer = 0 To 7
                n.Children(i) = New Node With {
                    .MinX = n.MinX + If((i And 1) <> 0, h, 0),
                    .MinY = n.MinY + If((i And 2) <> 0, h, 0),
                    .MinZ = n.MinZ + If((i And 4) <> 0, h, 0),
                    .Size = h, .Depth = n.Depth + 1}
            Next
        End Sub

        Private Shared Function ChildFor(n As Node, e As Entry) As Node
            Dim h As Double = n.Size / 2
            Dim i As Integer = If(e.X >= n.MinX + h, 1, 0) Or If(e.Y >= n.MinY + h, 2, 0) Or If(e.Z >= n.MinZ + h, 4, 0)
            Return n.Children(i)
        End Function

        Private Sub Insert(n As Node, e As Entry)
            Do While n.Children IsNot Nothing
                n = ChildFor(n, e)
            Loop
            n.Entries.Add(e)
            If n.Entries.Count > LeafCapacity AndAlso n.Size / 2 >= minSize AndAlso n.Depth < maxDepth Then
                Split(n)
                Dim old As List(Of Entry) = n.Entries
                n.Entries = New List(Of Entry)
                For Each o As Entry In old
                    Insert(n, o)
                Next
            End If
        End Sub

        ''' <summary> The item of the nearest point within the radius, or Nothing. </summary>
        Public Function GetNode(x As Double, y As Double, z As Double, radius As Double) As Object
            Dim best As Entry = Nothing
            Dim bestD As Double = radius * radius
            Dim stack As New Stack(Of Node)
            stack.Push(root)
            Do While stack.Count > 0
                Dim n As Node = stack.Pop()
                If n.DistanceSquared(x, y, z) > bestD Then Continue Do
                If n.Children IsNot Nothing Then
                    For Each c As Node In n.Children
                        stack.Push(c)
                    Next
                Else
                    For Each e As Entry In n.Entries
                        Dim d As Double = (e.X - x) ^ 2 + (e.Y - y) ^ 2 + (e.Z - z) ^ 2
                        If d <= bestD Then
                            bestD = d
                            best = e
                        End If
                    Next
                End If
            Loop
            Return If(best Is Nothing, Nothing, best.Item)
        End Function

    End Class

End Namespace
