Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' A basic text
''' </summary>
''' <remarks></remarks>
Public Class TextDrawable
    Inherits BaseMapTextDrawable

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Draw text
    ''' </summary>
    ''' <param name="sprite"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Draw(ByVal sprite As Sprite, ByVal transform As Matrix, ByVal width As Integer, ByVal height As Integer)
        ' Map position through the view transform. M41/M42 are the resulting screen x/y. Offsets
        ' are added afterwards, so they stay in unscaled pixels.
        Dim p As Matrix = Matrix.Multiply(Matrix.Translation(X, Y, 0), transform)
        DrawText(sprite, width, height, Color, p.M41 + XOffset, p.M42 + YOffset)
    End Sub

End Class
