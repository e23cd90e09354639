''' <summary>
''' Converts between points and pixels using ratios 3/4 and 4/3; GetPixelFromPoint narrows to
''' Integer, so 10 points (13.33) gives 13 pixels.
''' </summary>
Public Class Helper
    Public Const PixelToPointRatio As Double = 0.75
    Public Const PointToPixelRatio As Double = 4 / 3

    Public Shared Function GetPixelFromPoint(point As Double) As Integer
        Return point * PointToPixelRatio
    End Function

    Public Shared Function GetPointFromPixel(pixel As Integer) As Double
        Return pixel * PixelToPointRatio
    End Function
End Class
