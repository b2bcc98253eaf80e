''' <summary>
''' The output options of one batch, as chosen in OutputOptionsWindow and read by SaveListItem.
''' </summary>
Public Class OutputOptions
    Public Enum ResizeType
        Precentage
        Absolute
    End Enum

    ' "Same as source image", or an extension without its dot (jpg, png, bmp, gif, tif).
    Public OutputFormat As String = "Same as source image"
    Public jpegQuality As Double = 90
    Public ResizeImage As Boolean
    Public ResizeFormat As ResizeType = ResizeType.Precentage
    ' Percent of the source size, or pixels for Absolute (0 means "not given").
    Public ResizeWidth As Integer
    Public ResizeHeight As Integer
    Public AspectRatio As Boolean = True
    Public DontEnlargeSmallImage As Boolean = True
    Public Rename As Boolean
    Public RenameFormat As String = ""
    Public OutputPath As String = ""
End Class
