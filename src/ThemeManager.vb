''' <summary>
''' Owns the active theme. Components throughout the app listen for
''' <see cref="ThemeChanged"/> and re-paint from <see cref="Current"/>. System-default
''' mode detects the OS dark-theme preference via the registry key Windows maintains
''' for legacy Win32 apps; the preference is read only when the theme is applied.
''' </summary>
Public Module ThemeManager

    Private _current As ThemePalette = ThemePalette.Light()
    ''' <summary>
    ''' Holds the last value passed to Apply and is read only by CurrentTheme. Before the first
    ''' Apply it reports System_, while _current is still the Light preset whatever the OS setting
    ''' is.
    ''' </summary>
    Private _theme As AppTheme = AppTheme.System_

    Public ReadOnly Property Current As ThemePalette
        Get
            Return _current
        End Get
    End Property

    Public ReadOnly Property CurrentTheme As AppTheme
        Get
            Return _theme
        End Get
    End Property

    ''' <summary>
    ''' Raised with a Nothing sender and EventArgs.Empty at the end of every Apply, after the root
    ''' tree has been recolored. Handlers must read Current to get the new palette, because the
    ''' event carries no data.
    ''' </summary>
    Public Event ThemeChanged As EventHandler

    ''' <summary>
    ''' The steps run in a fixed order: pick the palette, recolor the root tree from it, then raise
    ''' ThemeChanged so listeners see the finished palette. Passing Nothing for root skips the
    ''' recolor but still raises the event.
    ''' </summary>
    Public Sub Apply(theme As AppTheme, root As Form)
        _theme = theme
        Select Case theme
            Case AppTheme.Light : _current = ThemePalette.Light()
            Case AppTheme.Dark : _current = ThemePalette.Dark()
            ' Handles System_ and also any other integer cast to AppTheme, so an out-of-range
            ' value follows the OS preference.
            Case Else
                ' System default: match the OS preference at call time. We don't
                ' attempt to auto-update when the user flips system theme.
                _current = If(IsSystemDark(), ThemePalette.Dark(), ThemePalette.Light())
        End Select
        ' ApplyToControl reads _current, so this call has to come after the Select has replaced
        ' it.
        If root IsNot Nothing Then ApplyToControl(root)
        RaiseEvent ThemeChanged(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns True only when the value exists, is an Integer and equals 0. If the Personalize key
    ''' is missing, GetValue returns Nothing; if only the value name is missing, it returns the
    ''' default 1. Either case, a non-integer value, or any exception gives False, which selects
    ''' light.
    ''' </summary>
    Public Function IsSystemDark() As Boolean
        Try
            ' HKCU\…\Themes\Personalize\AppsUseLightTheme: 1 = light, 0 = dark.
            ' Default to light if the key isn't readable for any reason.
            Dim v = Microsoft.Win32.Registry.GetValue(
                "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Themes\Personalize",
                "AppsUseLightTheme", 1)
            If v IsNot Nothing AndAlso TypeOf v Is Integer Then Return CInt(v) = 0
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Recursively walks the control tree and recolors standard WinForms controls
    ''' to match the active palette. The walk does not descend into a
    ''' FastColoredTextBox; its colors are set through its public properties.
    ''' </summary>
    Public Sub ApplyToControl(ctrl As Control)
        ' Lets callers and the recursion pass a missing control without checks.
        If ctrl Is Nothing Then Return
        ' Read once, so every branch of this call uses the same palette.
        Dim p = _current

        ' Select Case True takes the first matching branch, so subclass order matters. MenuStrip
        ' and StatusStrip derive from ToolStrip and must be tested before it. TableLayoutPanel,
        ' FlowLayoutPanel and a SplitContainer's SplitterPanels are Panels and land in the panel
        ' branch. A LinkLabel is a Label and gets muted text.
        Select Case True
            Case TypeOf ctrl Is Form
                ctrl.BackColor = p.Background
                ctrl.ForeColor = p.Text

            Case TypeOf ctrl Is MenuStrip
                Dim ms = CType(ctrl, MenuStrip)
                ms.BackColor = p.Surface
                ms.ForeColor = p.Text
                ' Each call builds a new renderer that captures this palette. A strip keeps its
                ' old colors until ApplyToControl reaches it again.
                ms.Renderer = New ThemedToolStripRenderer(p)

            Case TypeOf ctrl Is StatusStrip
                Dim ss = CType(ctrl, StatusStrip)
                ss.BackColor = p.Surface
                ss.ForeColor = p.TextMuted
                ss.Renderer = New ThemedToolStripRenderer(p)

            Case TypeOf ctrl Is ToolStrip
                Dim ts = CType(ctrl, ToolStrip)
                ts.BackColor = p.Surface
                ts.ForeColor = p.Text
                ts.Renderer = New ThemedToolStripRenderer(p)

            Case TypeOf ctrl Is GroupBox
                ctrl.BackColor = p.Background
                ctrl.ForeColor = p.TextMuted

            Case TypeOf ctrl Is Button
                Dim btn = CType(ctrl, Button)
                btn.FlatStyle = FlatStyle.Flat
                btn.FlatAppearance.BorderColor = p.Border
                btn.FlatAppearance.BorderSize = 1
                ' Hover is 15% and press is 30% of the way from Surface to Accent. With the light
                ' palette, t = 0.15 gives R = 255 + (0 − 255) × 0.15 = 216.75, which rounds to
                ' 217, so the result is (217, 235, 249).
                btn.FlatAppearance.MouseOverBackColor = Blend(p.Surface, p.Accent, 0.15F)
                btn.FlatAppearance.MouseDownBackColor = Blend(p.Surface, p.Accent, 0.3F)
                btn.BackColor = p.Surface
                btn.ForeColor = p.Text
                ' Without this, visual styles paint the button background and BackColor is
                ' ignored.
                btn.UseVisualStyleBackColor = False

            Case TypeOf ctrl Is TextBox
                Dim tb = CType(ctrl, TextBox)
                tb.BorderStyle = BorderStyle.FixedSingle
                tb.BackColor = p.SurfaceAlt
                tb.ForeColor = p.Text

            Case TypeOf ctrl Is ComboBox
                Dim cb = CType(ctrl, ComboBox)
                cb.FlatStyle = FlatStyle.Flat
                cb.BackColor = p.SurfaceAlt
                cb.ForeColor = p.Text

            Case TypeOf ctrl Is ListBox
                Dim lb = CType(ctrl, ListBox)
                lb.BorderStyle = BorderStyle.FixedSingle
                lb.BackColor = p.SurfaceAlt
                lb.ForeColor = p.Text

            Case TypeOf ctrl Is ListView
                Dim lv = CType(ctrl, ListView)
                lv.BorderStyle = BorderStyle.FixedSingle
                lv.BackColor = p.SurfaceAlt
                lv.ForeColor = p.Text
                lv.GridLines = False

            Case TypeOf ctrl Is RichTextBox
                Dim rtb = CType(ctrl, RichTextBox)
                rtb.BorderStyle = BorderStyle.FixedSingle
                rtb.BackColor = p.SurfaceAlt
                rtb.ForeColor = p.Text

            Case TypeOf ctrl Is FastColoredTextBoxNS.FastColoredTextBox
                With CType(ctrl, FastColoredTextBoxNS.FastColoredTextBox)
                    .BackColor = p.SurfaceAlt
                    .ForeColor = p.Text
                    .IndentBackColor = p.SurfaceAlt
                    .PaddingBackColor = p.SurfaceAlt
                    .ServiceLinesColor = p.Border
                    .LineNumberColor = p.TextMuted
                    .CaretColor = p.Text
                    .SelectionColor = p.Accent
                    ' A faint 8% tint marks the current line. In the dark palette, SurfaceAlt
                    ' (52,56,63) toward Accent (86,156,214) gives 52 + 34 × 0.08 = 54.72, which
                    ' rounds to 55, so the result is (55, 64, 75).
                    .CurrentLineColor = Blend(p.SurfaceAlt, p.Accent, 0.08F)
                    .FoldingIndicatorColor = p.TextMuted
                    .BookmarkColor = p.Accent
                    .TextAreaBorder = FastColoredTextBoxNS.TextAreaBorderType.None
                End With

            Case TypeOf ctrl Is CheckBox
                ' Transparent lets the parent's already-themed background show through behind the
                ' check box text.
                ctrl.BackColor = Color.Transparent
                ctrl.ForeColor = p.Text

            Case TypeOf ctrl Is Label
                ctrl.BackColor = Color.Transparent
                ctrl.ForeColor = p.TextMuted

            Case TypeOf ctrl Is DateTimePicker
                ctrl.BackColor = p.SurfaceAlt
                ctrl.ForeColor = p.Text

            Case TypeOf ctrl Is SplitContainer
                ctrl.BackColor = p.Background

            Case TypeOf ctrl Is TableLayoutPanel,
                 TypeOf ctrl Is FlowLayoutPanel,
                 TypeOf ctrl Is Panel
                ' Plain panels (no border): match the surrounding background so
                ' they don't show a contrasting block on screen.
                ctrl.BackColor = p.Background
                ctrl.ForeColor = p.Text

            ' Any control type not listed above still gets the base background and text colors.
            Case Else
                ctrl.BackColor = p.Background
                ctrl.ForeColor = p.Text
        End Select

        ' Don't recurse into FastColoredTextBox children: setting its colors
        ' via the public properties above is enough.
        If TypeOf ctrl Is FastColoredTextBoxNS.FastColoredTextBox Then Return

        ' Depth-first, parent before children. A child is recolored after its container, so a
        ' Transparent child draws over the container's new background.
        For Each child As Control In ctrl.Controls
            ApplyToControl(child)
        Next
    End Sub

    ''' <summary>
    ''' Linear interpolation per channel, with t clamped to 0–1. Because both inputs are bytes, each
    ''' result stays within 0–255. CInt rounds to the nearest integer and sends halves to the even
    ''' neighbor. Alpha is dropped, so the result is always opaque.
    ''' </summary>
    Private Function Blend(a As Color, b As Color, t As Single) As Color
        If t < 0 Then t = 0
        If t > 1 Then t = 1
        Dim r = CInt(a.R + (CInt(b.R) - a.R) * t)
        Dim g = CInt(a.G + (CInt(b.G) - a.G) * t)
        Dim bl = CInt(a.B + (CInt(b.B) - a.B) * t)
        Return Color.FromArgb(r, g, bl)
    End Function

End Module

''' <summary>
''' ToolStrip renderer painted from a <see cref="ThemedColorTable"/>. Item text
''' color is forced through the palette in <see cref="OnRenderItemText"/>;
''' background fills come from the color table's per-property values.
''' </summary>
Friend NotInheritable Class ThemedToolStripRenderer
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' Square corners, so the strip edges don't show rounded cut-outs of the parent color.
    ''' </summary>
    Public Sub New(p As ThemePalette)
        MyBase.New(New ThemedColorTable(p))
        RoundedEdges = False
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        ' ColorTable is the ThemedColorTable given to the constructor, so the cast holds. Every
        ' item's text is forced to Palette.Text, whatever its own ForeColor is, including
        ' status-strip labels that ApplyToControl set to TextMuted.
        e.TextColor = DirectCast(ColorTable, ThemedColorTable).Palette.Text
        MyBase.OnRenderItemText(e)
    End Sub
End Class

''' <summary>
''' ProfessionalColorTable subclass that returns neutral, theme-aware colors so
''' the menubar / toolstrip / status strip all match the rest of the UI.
''' </summary>
Friend NotInheritable Class ThemedColorTable
    Inherits ProfessionalColorTable

    ''' <summary>
    ''' Captured at construction and never swapped. Each getter derives its color from it on every
    ''' call, so a palette mutated in place changes the next repaint.
    ''' </summary>
    Public ReadOnly Palette As ThemePalette

    Public Sub New(p As ThemePalette)
        Palette = p
        ' With system colors on, the professional renderer can use system colors instead of these
        ' overrides.
        UseSystemColors = False
    End Sub

    Public Overrides ReadOnly Property MenuStripGradientBegin As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    Public Overrides ReadOnly Property MenuStripGradientEnd As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelected As Color
        Get
            ' Hovered items use a 25% accent tint. With the light palette, B = 255 + (212 − 255) ×
            ' 0.25 = 244.25, which rounds to 244, so the result is (191, 221, 244).
            Return Blend(Palette.Surface, Palette.Accent, 0.25F)
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientBegin As Color
        Get
            Return Blend(Palette.Surface, Palette.Accent, 0.25F)
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemSelectedGradientEnd As Color
        Get
            ' The gradient fades from 25% to 15%, so a selected item is slightly darker at its
            ' start.
            Return Blend(Palette.Surface, Palette.Accent, 0.15F)
        End Get
    End Property

    ''' <summary>
    ''' Pressed (open) top-level items use plain Surface, so an open menu header matches the
    ''' drop-down background below.
    ''' </summary>
    Public Overrides ReadOnly Property MenuItemPressedGradientBegin As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemPressedGradientEnd As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    Public Overrides ReadOnly Property MenuItemBorder As Color
        Get
            Return Palette.Border
        End Get
    End Property

    Public Overrides ReadOnly Property MenuBorder As Color
        Get
            Return Palette.Border
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripDropDownBackground As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    ''' <summary>
    ''' All three stops match the drop-down background, so no separate image-margin band is drawn.
    ''' </summary>
    Public Overrides ReadOnly Property ImageMarginGradientBegin As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientMiddle As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    Public Overrides ReadOnly Property ImageMarginGradientEnd As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    Public Overrides ReadOnly Property StatusStripGradientBegin As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    Public Overrides ReadOnly Property StatusStripGradientEnd As Color
        Get
            Return Palette.Surface
        End Get
    End Property

    Public Overrides ReadOnly Property ToolStripBorder As Color
        Get
            Return Palette.Border
        End Get
    End Property

    ''' <summary>
    ''' Dark and light separator strokes share one color, so each separator draws in a single tone.
    ''' </summary>
    Public Overrides ReadOnly Property SeparatorDark As Color
        Get
            Return Palette.Border
        End Get
    End Property

    Public Overrides ReadOnly Property SeparatorLight As Color
        Get
            Return Palette.Border
        End Get
    End Property

    ''' <summary>
    ''' Same clamped per-channel interpolation and rounding as ThemeManager.Blend, kept Shared so
    ''' the color-table getters can call it.
    ''' </summary>
    Private Shared Function Blend(a As Color, b As Color, t As Single) As Color
        If t < 0 Then t = 0
        If t > 1 Then t = 1
        Return Color.FromArgb(CInt(a.R + (CInt(b.R) - a.R) * t), CInt(a.G + (CInt(b.G) - a.G) * t), CInt(a.B + (CInt(b.B) - a.B) * t))
    End Function
End Class
