''' <summary>
''' Add is ByRef, so the caller's variable gets a new array one element longer. A Nothing array
''' becomes a one-element array.
''' </summary>
Module ArrayExtension
    ''' <summary>
    ''' Adds an item to the provided array
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> _
    Public Sub Add(Of T)(ByRef arr As T(), item As T)
        If arr IsNot Nothing Then
            Array.Resize(arr, arr.Length + 1)
            arr(arr.Length - 1) = item
        Else
            ReDim arr(0)
            arr(0) = item
        End If
    End Sub
End Module
