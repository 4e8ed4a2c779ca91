' Defines the fixed color palette as shared read-only System.Drawing colors, covering backgrounds,
' accents, borders, text, status, inputs and buttons. Every value uses the three-argument
' Color.FromArgb, so each color is fully opaque with alpha 255.
Option Strict On
Option Explicit On

Imports System.Drawing

Public NotInheritable Class ThemeColors
    ''' <summary>
    ''' Each background step gets lighter: window 5,12,22, then panel, card, and card hover
    ''' 13,39,64.
    ''' </summary>
    Public Shared ReadOnly WindowBackground As Color = Color.FromArgb(5, 12, 22)
    Public Shared ReadOnly PanelBackground As Color = Color.FromArgb(8, 24, 40)
    Public Shared ReadOnly CardBackground As Color = Color.FromArgb(10, 31, 52)
    Public Shared ReadOnly CardBackgroundHover As Color = Color.FromArgb(13, 39, 64)
    Public Shared ReadOnly Accent As Color = Color.FromArgb(0, 190, 255)
    Public Shared ReadOnly AccentDark As Color = Color.FromArgb(0, 126, 180)
    Public Shared ReadOnly AccentSoft As Color = Color.FromArgb(35, 120, 165)
    Public Shared ReadOnly Border As Color = Color.FromArgb(29, 70, 98)
    ''' <summary>
    ''' Has the same RGB as Accent.
    ''' </summary>
    Public Shared ReadOnly BorderBright As Color = Color.FromArgb(0, 190, 255)
    ''' <summary>
    ''' Brightness falls from primary to secondary to disabled text.
    ''' </summary>
    Public Shared ReadOnly TextPrimary As Color = Color.FromArgb(235, 244, 250)
    Public Shared ReadOnly TextSecondary As Color = Color.FromArgb(157, 181, 197)
    Public Shared ReadOnly TextDisabled As Color = Color.FromArgb(93, 112, 126)
    Public Shared ReadOnly Success As Color = Color.FromArgb(79, 220, 116)
    Public Shared ReadOnly Warning As Color = Color.FromArgb(255, 193, 7)
    Public Shared ReadOnly ErrorColor As Color = Color.FromArgb(255, 92, 92)
    Public Shared ReadOnly InputBackground As Color = Color.FromArgb(5, 18, 31)
    Public Shared ReadOnly InputBorder As Color = Color.FromArgb(39, 76, 101)
    Public Shared ReadOnly ButtonBackground As Color = Color.FromArgb(12, 44, 68)
    Public Shared ReadOnly ButtonHover As Color = Color.FromArgb(18, 65, 96)
    ''' <summary>
    ''' Pressed is darker than the button background, and hover is lighter than it.
    ''' </summary>
    Public Shared ReadOnly ButtonPressed As Color = Color.FromArgb(7, 36, 58)

    ''' <summary>
    ''' Private constructor; the class only exposes shared fields.
    ''' </summary>
    Private Sub New()
    End Sub
End Class
