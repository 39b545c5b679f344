Imports System.ComponentModel
Imports DevExpress.LookAndFeel

''' <summary>
''' Colours and common images that follow the active skin: text colour, state colours adjusted
''' for dark skins, and the images of the common dialog buttons.
''' </summary>
Public Class SkinHelpers

    Public Enum CommonImages
        Ok
        No
        Cancel
        SaveIcon
        CloseIcon
    End Enum

    Public Shared ReadOnly Property Instance As New SkinHelpers()

    ''' <summary>
    ''' True while a designer hosts the controls (no application is running).
    ''' </summary>
    Public Shared ReadOnly Property IsInDesignMode As Boolean
        Get
            Return LicenseManager.UsageMode = LicenseUsageMode.Designtime
        End Get
    End Property

    ''' <summary>
    ''' A skin counts as dark when its name says so or its window background is dark.
    ''' </summary>
    Public ReadOnly Property IsDarkTheme As Boolean
        Get
            Dim skinName As String = If(UserLookAndFeel.Default.ActiveSkinName, "")
            If skinName.IndexOf("Dark", StringComparison.OrdinalIgnoreCase) >= 0 OrElse skinName.IndexOf("Black", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            Return SystemColors.Window.GetBrightness() < 0.5
        End Get
    End Property

    Public ReadOnly Property WindowTextColor As Color
        Get
            Return If(IsDarkTheme, Color.WhiteSmoke, SystemColors.WindowText)
        End Get
    End Property

    Public ReadOnly Property BlackSkinColor As Color
        Get
            Return If(IsDarkTheme, Color.White, Color.Black)
        End Get
    End Property

    Public ReadOnly Property GraySkinColor As Color
        Get
            Return If(IsDarkTheme, Color.FromArgb(64, 64, 64), Color.FromArgb(230, 230, 230))
        End Get
    End Property

    Public ReadOnly Property ErrorColor As Color
        Get
            Return AdjustSkinColor(DXSkinColors.IconColors.Red, 30)
        End Get
    End Property

    Public ReadOnly Property WarningColor As Color
        Get
            Return AdjustSkinColor(DXSkinColors.IconColors.Yellow, 30)
        End Get
    End Property

    Public ReadOnly Property QuestionColor As Color
        Get
            Return AdjustSkinColor(DXSkinColors.IconColors.Blue, 30)
        End Get
    End Property

    Public ReadOnly Property SuccessColor As Color
        Get
            Return AdjustSkinColor(DXSkinColors.IconColors.Green, 30)
        End Get
    End Property

    ''' <summary>
    ''' The SVG palette of the active skin; the skins here carry none, so images keep their own
    ''' colours.
    ''' </summary>
    Public ReadOnly Property Pallette As DevExpress.Utils.Design.ISvgPaletteProvider
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Lightens a colour by the given percent on a dark skin and darkens it on a light one, so it
    ''' stays readable on the skin's background.
    ''' </summary>
    Public Function AdjustSkinColor(color As Color, percent As Integer) As Color
        Dim f As Double = Math.Max(0, Math.Min(100, percent)) / 100.0
        If IsDarkTheme Then
            Return Color.FromArgb(color.A, CInt(color.R + (255 - color.R) * f), CInt(color.G + (255 - color.G) * f), CInt(color.B + (255 - color.B) * f))
        Else
            Return Color.FromArgb(color.A, CInt(color.R * (1 - f)), CInt(color.G * (1 - f)), CInt(color.B * (1 - f)))
        End If
    End Function

    ''' <summary>
    ''' The colour as plain opaque RGB (named, system and transparent colours resolved).
    ''' </summary>
    Public Function GetCleanRgbSkinColor(color As Color) As Color
        Return Color.FromArgb(255, color.R, color.G, color.B)
    End Function

    Public Function GetCommonImage16x16(image As CommonImages) As Image
        Select Case image
            Case CommonImages.Ok
                Return GlobalProperties.GlobalImages.GetImage16x16("apply")
            Case CommonImages.No
                Return GlobalProperties.GlobalImages.GetImage16x16("delete")
            Case CommonImages.Cancel
                Return GlobalProperties.GlobalImages.GetImage16x16("cancel")
            Case CommonImages.SaveIcon
                Return GlobalProperties.GlobalImages.GetImage16x16("save")
            Case Else
                Return GlobalProperties.GlobalImages.GetImage16x16("close")
        End Select
    End Function

End Class
