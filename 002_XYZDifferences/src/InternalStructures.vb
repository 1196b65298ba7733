''' <summary>
''' Index of the names "прямой", "грани", "оси" that GetBaseline and GetDrawSide put in their prompts.
''' </summary>
Public Enum GlobalOrLocal
    [Global] = 0
    Local = 1
End Enum

''' <summary>
''' Structures shared by a command and its drag callback.
''' </summary>
Public Class InternalStructures

    ''' <summary>
    ''' State of the linear deviation block that DIMDIFFS inserts and BlockDragCallback previews.
    ''' </summary>
    Public Structure BlockParameters

        Public Enum BlockState
            Init
            Drawn
        End Enum

        Public Enum Side
            Right
            Left
        End Enum

        Public Enum Rack
            NotUse
            Use
        End Enum

        Public Enum Position
            Top
            Bottom
        End Enum

        Public State As BlockState
        ''' <summary> Side of the baseline the design point lies on. </summary>
        Public Direction As Side
        ''' <summary> Distance of the dimension line from the design point's foot on the baseline. </summary>
        Public Height As Double
        Public Scale As Double
        ''' <summary> The design offset: from the baseline to the design point. </summary>
        Public Width As Double
        Public UseRack As Rack
        Public RackWidth As Double
        Public VerticalPosition As Position
        Public DesignAttributeWidth As Double
        Public SurveyAttributeWidth As Double

        Public ReadOnly Property InverseHorizontal As Short
            Get
                Throw New NotImplementedException("BlockParameters.InverseHorizontal")
            End Get
        End Property

        Public ReadOnly Property InverseVertical As Short
            Get
                Throw New NotImplementedException("BlockParameters.InverseVertical")
            End Get
        End Property

        Public ReadOnly Property ViewMode As Short
            Get
                Throw New NotImplementedException("BlockParameters.ViewMode")
            End Get
        End Property

        Public ReadOnly Property DesignAttributeX As Double
            Get
                Throw New NotImplementedException("BlockParameters.DesignAttributeX")
            End Get
        End Property

        Public ReadOnly Property DesignAttributeY As Double
            Get
                Throw New NotImplementedException("BlockParameters.DesignAttributeY")
            End Get
        End Property

        Public ReadOnly Property SurveyAttributeX As Double
            Get
                Throw New NotImplementedException("BlockParameters.SurveyAttributeX")
            End Get
        End Property

        Public ReadOnly Property SurveyAttributeY As Double
            Get
                Throw New NotImplementedException("BlockParameters.SurveyAttributeY")
            End Get
        End Property
    End Structure

End Class
