''' <summary>
''' Named watermark placements (nine anchors plus Custom) and watermark kinds, image or text.
''' </summary>
Public Enum WatermarkPosition
    TopLeft
    TopCenter
    TopRight
    MiddleLeft
    MiddleCenter
    MiddleRight
    BottomLeft
    BottomCenter
    BottomRight
    Custom
End Enum
Public Enum WatermarkType
    Image
    Text
End Enum
