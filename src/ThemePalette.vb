''' <summary>
''' User-selectable theme preference. System_ honors the OS dark/light setting
''' (read via the registry); the other two are explicit overrides.
''' </summary>
Public Enum AppTheme
    ''' <summary>
    ''' System_ is 0, so a default AppTheme value means follow the OS.
    ''' </summary>
    System_ = 0
    Light = 1
    Dark = 2
End Enum

''' <summary>
''' Named-color palette consumed by every themed control. Two presets are
''' available via the shared factory methods, but make your own by setting the
''' properties directly. Components listen for <see cref="ThemeManager.ThemeChanged"/> and
''' re-apply colors from <see cref="ThemeManager.Current"/> when it fires.
''' </summary>
Public NotInheritable Class ThemePalette
    Public Property IsDark As Boolean

    Public Property Background As Color
    Public Property Surface As Color
    Public Property SurfaceAlt As Color
    Public Property Border As Color
    Public Property Text As Color
    Public Property TextMuted As Color
    Public Property Accent As Color
    Public Property AccentText As Color

    Public Property MatchHighlight As Color
    Public Property MatchHighlightText As Color

    Public Shared Function Light() As ThemePalette
        ' Each call returns a new instance, so changing one palette's properties never affects
        ' another. Surface and SurfaceAlt are both white; Background is a slightly off-white.
        Return New ThemePalette With {
            .IsDark = False,
            .Background = Color.FromArgb(253, 253, 254),
            .Surface = Color.FromArgb(255, 255, 255),
            .SurfaceAlt = Color.FromArgb(255, 255, 255),
            .Border = Color.FromArgb(225, 228, 232),
            .Text = Color.FromArgb(28, 30, 34),
            .TextMuted = Color.FromArgb(90, 95, 102),
            .Accent = Color.FromArgb(0, 120, 212),
            .AccentText = Color.White,
            .MatchHighlight = Color.FromArgb(255, 235, 59),
            .MatchHighlightText = Color.Black
        }
    End Function

    ''' <summary>
    ''' Brightness rises from Background to Surface to SurfaceAlt to Border, so inputs stand out
    ''' from strips and strips from the window.
    ''' </summary>
    Public Shared Function Dark() As ThemePalette
        Return New ThemePalette With {
            .IsDark = True,
            .Background = Color.FromArgb(37, 40, 44),
            .Surface = Color.FromArgb(45, 48, 54),
            .SurfaceAlt = Color.FromArgb(52, 56, 63),
            .Border = Color.FromArgb(70, 74, 82),
            .Text = Color.FromArgb(230, 232, 236),
            .TextMuted = Color.FromArgb(165, 170, 180),
            .Accent = Color.FromArgb(86, 156, 214),
            .AccentText = Color.White,
            .MatchHighlight = Color.FromArgb(255, 213, 79),
            .MatchHighlightText = Color.Black
        }
    End Function
End Class
