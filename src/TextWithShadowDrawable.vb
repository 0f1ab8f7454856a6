' Draws the message twice at the transformed position, first in black one pixel right and down,
' then in the configured colour on top, so the black copy shows as a drop shadow.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' A text with a shadow
''' </summary>
''' <remarks></remarks>
Public Class TextWithShadowDrawable
    Inherits TextDrawable

    Private ReadOnly SHADOW_COLOR As System.Drawing.Color = System.Drawing.Color.Black

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Draw text
    ''' </summary>
    ''' <param name="sprite"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Draw(ByVal sprite As Sprite, ByVal transform As Matrix, ByVal width As Integer, ByVal height As Integer)
        Dim p As Matrix = Matrix.Multiply(Matrix.Translation(X, Y, 0), transform)
        ' The shadow must be drawn before the coloured text so that the coloured pass covers all
        ' of it except the offset edge.
        DrawText(sprite, width, height, SHADOW_COLOR, p.M41 + XOffset + 1, p.M42 + YOffset + 1)
        DrawText(sprite, width, height, Color, p.M41 + XOffset, p.M42 + YOffset)
    End Sub

End Class
