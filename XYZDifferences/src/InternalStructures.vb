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

        ''' <summary>
        ''' 1 mirrors the block across its Y axis. The block's X axis points to the right of the
        ''' baseline, so a design point on the left (Direction Left) needs the mirror.
        ''' </summary>
        Public ReadOnly Property InverseHorizontal As Short
            Get
                Return If(Direction = Side.Left, 1S, 0S)
            End Get
        End Property

        ''' <summary>
        ''' 1 mirrors the block across its X axis, so that the dimension line lies on the side of the
        ''' point given at the drag. Top (left of the way from the baseline to the design point) is
        ''' the block's +Y for Direction Right, and -Y once the block is mirrored for Left.
        ''' </summary>
        Public ReadOnly Property InverseVertical As Short
            Get
                Return If((Direction = Side.Left) Xor (VerticalPosition = Position.Bottom), 1S, 0S)
            End Get
        End Property

        ''' <summary> Visibility state of the block: 0 texts on the dimension line, 1 texts on the rack. </summary>
        Public ReadOnly Property ViewMode As Short
            Get
                Return If(UseRack = Rack.Use, 1S, 0S)
            End Get
        End Property

        ''' <summary>
        ''' The texts are centred on the dimension line, or on the rack beyond the design point when
        ''' they are wider than the offset.
        ''' </summary>
        Public ReadOnly Property DesignAttributeX As Double
            Get
                If UseRack = Rack.Use Then Return Width + RackWidth / 2
                Return Width / 2
            End Get
        End Property

        ''' <summary> The design text sits 0.8 × Scale above the dimension line. </summary>
        Public ReadOnly Property DesignAttributeY As Double
            Get
                Return Height + 0.8 * Scale
            End Get
        End Property

        ''' <summary> The survey text stands under the design text. </summary>
        Public ReadOnly Property SurveyAttributeX As Double
            Get
                Return DesignAttributeX
            End Get
        End Property

        ''' <summary> The survey text sits 0.8 × Scale below the dimension line. </summary>
        Public ReadOnly Property SurveyAttributeY As Double
            Get
                Return Height - 0.8 * Scale
            End Get
        End Property
    End Structure

End Class
