' Supplies a custom color table for Windows Forms tool strips, menus and status strips by
' overriding ProfessionalColorTable and mapping each surface to a named system color through
' Color.FromName. MenuItemBorder is the one exception and uses a literal ARGB value. The highlight
' and border overrides at the top name no colors themselves: they return other properties of the
' same instance, so their values come from the named-color getters further down. Each getter
' builds a new Color on every call, and the class keeps no fields. A ProfessionalColorTable takes
' effect when it is given to a ToolStripProfessionalRenderer.
Imports System.Drawing
Imports System.Windows.Forms

Namespace CustomColors
Class SetColors
    Inherits ProfessionalColorTable

    ''' <summary>
    ''' Reads ButtonSelectedGradientMiddle through Me, so this resolves to ButtonHighlight, and
    ''' changing that middle color changes this highlight too.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonSelectedHighlight As System.Drawing.Color
        Get
            Return Me.ButtonSelectedGradientMiddle
        End Get
    End Property

    ''' <summary>
    ''' Resolves to ButtonShadow through ButtonSelectedBorder below.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonSelectedHighlightBorder As System.Drawing.Color
        Get
            Return Me.ButtonSelectedBorder
        End Get
    End Property

    ''' <summary>
    ''' Chains to ButtonPressedGradientMiddle, which gives ButtonFace, so the pressed highlight and
    ''' the pressed gradient middle stay identical.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonPressedHighlight As System.Drawing.Color
        Get
            Return Me.ButtonPressedGradientMiddle
        End Get
    End Property

    ''' <summary>
    ''' Takes two hops: ButtonPressedBorder returns ButtonSelectedBorder, which returns
    ''' ButtonShadow.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonPressedHighlightBorder As System.Drawing.Color
        Get
            Return Me.ButtonPressedBorder
        End Get
    End Property

    ''' <summary>
    ''' Follows ButtonCheckedGradientMiddle, giving ButtonFace.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonCheckedHighlight As System.Drawing.Color
        Get
            Return Me.ButtonCheckedGradientMiddle
        End Get
    End Property

    ''' <summary>
    ''' Uses the selected border rather than a checked-specific one, so editing ButtonSelectedBorder
    ''' recolors the selected, pressed and checked borders together.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonCheckedHighlightBorder As System.Drawing.Color
        Get
            Return Me.ButtonSelectedBorder
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedBorder As System.Drawing.Color
        Get
            Return Me.ButtonSelectedBorder
        End Get
    End Property

    ''' <summary>
    ''' Single source for every button border override in this class: ButtonSelectedHighlightBorder,
    ''' ButtonPressedHighlightBorder, ButtonCheckedHighlightBorder and ButtonPressedBorder all lead
    ''' here.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonSelectedBorder As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonShadow")
        End Get
    End Property

    ''' <summary>
    ''' The checked gradient runs ButtonFace, ButtonFace, ButtonHighlight, so the fill stays flat
    ''' for two stops and lightens only toward the end.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonCheckedGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonFace")
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientMiddle As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonFace")
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonCheckedGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonHighlight")
        End Get
    End Property

    ''' <summary>
    ''' The selected gradient reverses the checked and pressed order: ButtonHighlight for the first
    ''' two stops and ButtonFace at the end, so a selected button starts lighter than a pressed one.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonSelectedGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonHighlight")
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientMiddle As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonHighlight")
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonFace")
        End Get
    End Property

    ''' <summary>
    ''' Matches the checked gradient stop for stop, so pressed and checked buttons draw the same
    ''' fill.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonPressedGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonFace")
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientMiddle As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonFace")
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonPressedGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ButtonHighlight")
        End Get
    End Property

    ''' <summary>
    ''' Check marks sit on Menu whether idle or selected; only the pressed state switches to
    ''' MenuHighlight.
    ''' </summary>
    Public Overrides ReadOnly Property CheckBackground As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Menu")
        End Get
    End Property

    Public Overrides ReadOnly Property CheckSelectedBackground As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Menu")
        End Get
    End Property

    Public Overrides ReadOnly Property CheckPressedBackground As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("MenuHighlight")
        End Get
    End Property

    ''' <summary>
    ''' The grip pairs a dark and a light control shade.
    ''' </summary>
    Public Overrides ReadOnly Property GripDark As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlDark")
        End Get
    End Property

    Public Overrides ReadOnly Property GripLight As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlLight")
        End Get
    End Property

    ''' <summary>
    ''' The image margin goes ControlLight, ControlLight, Menu, ending in the same Menu color that
    ''' ToolStripDropDownBackground uses.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlLight")
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlLight")
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Menu")
        End Get
    End Property

    ''' <summary>
    ''' The revealed margin keeps the same shape but starts from ControlLightLight instead of
    ''' ControlLight, still ending at Menu.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginRevealedGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlLightLight")
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginRevealedGradientMiddle As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlLightLight")
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginRevealedGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Menu")
        End Get
    End Property

    ''' <summary>
    ''' Begin and end are equal, so the menu strip fills as a solid ControlLight band.
    ''' </summary>
    Public Overrides ReadOnly Property MenuStripGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlLight")
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlLight")
        End Get
    End Property

    ''' <summary>
    ''' MenuHighlight is used here and for both selected gradient stops below, so selected items
    ''' look the same whether drawn flat or as a gradient.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelected As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("MenuHighlight")
        End Get
    End Property

    ''' <summary>
    ''' Alpha 0 makes the item border fully transparent, so selected items show only their
    ''' MenuHighlight fill with no outline.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemBorder As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromArgb(0, 0, 0, 0)
        End Get
    End Property

    ''' <summary>
    ''' The drop-down outline uses ControlDark, the same as GripDark.
    ''' </summary>
    Public Overrides ReadOnly Property MenuBorder As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlDark")
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("MenuHighlight")
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("MenuHighlight")
        End Get
    End Property

    ''' <summary>
    ''' All three pressed stops are Menu, matching ToolStripDropDownBackground.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemPressedGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Menu")
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Menu")
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Menu")
        End Get
    End Property

    Public Overrides ReadOnly Property RaftingContainerGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Control")
        End Get
    End Property

    Public Overrides ReadOnly Property RaftingContainerGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Control")
        End Get
    End Property

    ''' <summary>
    ''' Separators pair ActiveBorder for the dark line with Control for the light line.
    ''' </summary>
    Public Overrides ReadOnly Property SeparatorDark As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ActiveBorder")
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Control")
        End Get
    End Property

    ''' <summary>
    ''' The status strip fades from ControlLight to Control, the same pair used by the
    ''' ToolStripPanel gradient.
    ''' </summary>
    Public Overrides ReadOnly Property StatusStripGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlLight")
        End Get
    End Property

    Public Overrides ReadOnly Property StatusStripGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Control")
        End Get
    End Property

    ''' <summary>
    ''' The border uses the same Control color as the rafting container and overflow button.
    ''' </summary>
    Public Overrides ReadOnly Property ToolStripBorder As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Control")
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripDropDownBackground As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Menu")
        End Get
    End Property

    ''' <summary>
    ''' Three equal MenuBar stops give tool strips a flat fill.
    ''' </summary>
    Public Overrides ReadOnly Property ToolStripGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("MenuBar")
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientMiddle As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("MenuBar")
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("MenuBar")
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripContentPanelGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("AppWorkspace")
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripContentPanelGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("AppWorkspace")
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripPanelGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("ControlLight")
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripPanelGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Control")
        End Get
    End Property

    ''' <summary>
    ''' The overflow button gradient is flat Control at all three stops.
    ''' </summary>
    Public Overrides ReadOnly Property OverflowButtonGradientBegin As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Control")
        End Get
    End Property

    Public Overrides ReadOnly Property OverflowButtonGradientMiddle As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Control")
        End Get
    End Property

    Public Overrides ReadOnly Property OverflowButtonGradientEnd As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromName("Control")
        End Get
    End Property
End Class

End Namespace
