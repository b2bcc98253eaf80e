''' <summary>
''' Holds the settings for one watermark as public fields that callers read and write directly. The
''' constructor sets defaults for a text watermark: bold white Arial at size 7 with a black shadow,
''' transparency 50, top-left position, a white transparent colour and relative placement. Every
''' other field keeps its type default.
''' </summary>
Public Class Watermark

    Public Type As WatermarkType
    Public ImagePath As String
    Public TransparentColor As System.Windows.Media.Color
    Public Text As String
    Public FontFamily As String
    Public FontSize As Integer

    Public FontBold As Boolean
    Public FontItalic As Boolean
    Public FontUnderline As Boolean
    Public FontStrikethrough As Boolean

    Public Shadow As Boolean
    Public TextColor As System.Windows.Media.Color
    Public ShadowColor As System.Windows.Media.Color

    Public Transparency As Integer

    Public Rotation As Integer
    Public Position As WatermarkPosition
    Public CustomPositionLeft As Integer
    Public CustomPositionTop As Integer

    ''' <summary>
    ''' After construction, tiling is off in both directions and both spacings are zero.
    ''' </summary>
    Public HorizontalTiling As Boolean
    Public HorizontalSpacing As Integer
    Public VerticalTiling As Boolean
    Public VerticalSpacing As Integer

    Public PaddingLeft As Integer
    Public PaddingTop As Integer
    Public PaddingRight As Integer
    Public PaddingBottom As Integer

    Public LabelName As String
    Public SettingName As String

    Public IsTransparent As Boolean
    Public IsRelative As Boolean

    ''' <summary>
    ''' Only Type comes from the caller; ImagePath, Text, LabelName and SettingName stay Nothing
    ''' until set.
    ''' </summary>
    Public Sub New(ByVal t As WatermarkType)

        Type = t
        FontFamily = "Arial"
        FontSize = 7
        FontBold = True
        Shadow = True
        TextColor = System.Windows.Media.Colors.White
        ShadowColor = System.Windows.Media.Colors.Black
        Transparency = 50
        Position = WatermarkPosition.TopLeft
        TransparentColor = System.Windows.Media.Colors.White
        IsRelative = True

    End Sub

End Class
