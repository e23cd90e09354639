' Stand-in for Kaliko.ImageLibrary (KalikoImage and PadScaling). Compile-only: the members exist
' so the program builds, and they throw until a later stand-in does the work.
Namespace Kaliko.ImageLibrary

    Public Class KalikoImage
        Implements IDisposable

        Public Sub New(fileName As String)
            Throw New NotSupportedException("not in this stand-in yet")
        End Sub

        Public Property BackgroundColor As System.Drawing.Color

        Public Sub RotateFlip(rotateFlipType As RotateFlipType)
            Throw New NotSupportedException("not in this stand-in yet")
        End Sub

        Public Function Scale(scaling As Scaling.PadScaling) As KalikoImage
            Throw New NotSupportedException("not in this stand-in yet")
        End Function

        Public Sub SaveJpg(stream As Stream, quality As Long)
            Throw New NotSupportedException("not in this stand-in yet")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Kaliko.ImageLibrary.Scaling

    Public Class PadScaling
        Public Sub New(width As Integer, height As Integer)
            Me.Width = width
            Me.Height = height
        End Sub

        Public ReadOnly Property Width As Integer
        Public ReadOnly Property Height As Integer
    End Class

End Namespace
