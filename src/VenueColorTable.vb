''' <summary>
''' Routes the menu strip's highlights onto the venue palette so no open menu paints
''' its dropdown in the light system colours.
''' </summary>
Public Class VenueColorTable
    Inherits ProfessionalColorTable

    ''' <summary>
    ''' ProfessionalColorTable supplies the colours the professional tool strip renderer reads, and
    ''' each override here returns a Theme colour in place of a system one.
    ''' </summary>
    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
        Get
            Return Theme.Panel
        End Get
    End Property

    ''' <summary>
    ''' Begin and end share one colour, so the menu strip background draws flat rather than as a
    ''' gradient.
    ''' </summary>
    Public Overrides ReadOnly Property MenuStripGradientBegin As Color
        Get
            Return Theme.Panel
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd As Color
        Get
            Return Theme.Panel
        End Get
    End Property

    ''' <summary>
    ''' Hovered items take the selection tint in both the solid and the gradient forms.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            Return Theme.Selection
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
        Get
            Return Theme.Selection
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
        Get
            Return Theme.Selection
        End Get
    End Property

    ''' <summary>
    ''' The pressed gradient paints a top-level item while its dropdown is open, and all three stops
    ''' use deep gold.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
        Get
            Return Theme.GoldDeep
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientMiddle As Color
        Get
            Return Theme.GoldDeep
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
        Get
            Return Theme.GoldDeep
        End Get
    End Property

    ''' <summary>
    ''' Hovered items are outlined in deep gold, while the dropdown's own border uses the line
    ''' colour.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return Theme.GoldDeep
        End Get
    End Property

    Public Overrides ReadOnly Property MenuBorder As Color
        Get
            Return Theme.Line
        End Get
    End Property

    ''' <summary>
    ''' The image margin is the column at the left of a dropdown for icons and checks; matching the
    ''' dropdown background makes it blend in.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return Theme.Panel
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return Theme.Panel
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return Theme.Panel
        End Get
    End Property

    ''' <summary>
    ''' Both separator halves use the line colour, so a separator reads as a single tone.
    ''' </summary>
    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            Return Theme.Line
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return Theme.Line
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripBorder As Color
        Get
            Return Theme.Line
        End Get
    End Property

    ''' <summary>
    ''' A tool strip button under the pointer gets a gold border over the selection fill.
    ''' </summary>
    Public Overrides ReadOnly Property ButtonSelectedBorder As Color
        Get
            Return Theme.Gold
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientBegin As Color
        Get
            Return Theme.Selection
        End Get
    End Property

    Public Overrides ReadOnly Property ButtonSelectedGradientEnd As Color
        Get
            Return Theme.Selection
        End Get
    End Property
End Class
