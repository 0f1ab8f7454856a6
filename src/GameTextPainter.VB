Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Public Class GameTextPainter
	Public Property GraphicsDevice As Device
	Public Property WorldSprite As Sprite
	Public Property ScreenSprite As Sprite
	Public Property HUDTextSprite As Sprite

	Private worldText As New List(Of TextDrawable)
	Private alwaysShownWorldText As New List(Of TextDrawable)
	Private screenText As New List(Of TextDrawable)
	Private singleFrameWorldText As New Stack(Of TextDrawable)
	Private singleFrameScreenText As New Stack(Of TextDrawable)
	Private HUDText As New Stack(Of TextDrawable)

	Public Sub New(ByVal graphicsdevice As Device)
		Me.GraphicsDevice = graphicsdevice
		WorldSprite = New Sprite(graphicsdevice)
		ScreenSprite = New Sprite(graphicsdevice)
		HUDTextSprite = New Sprite(graphicsdevice)
	End Sub

	Public Sub OnLostDevice()
		For Each s As Sprite In {WorldSprite, ScreenSprite, HUDTextSprite}
			If Not s Is Nothing AndAlso Not s.Disposed Then s.OnLostDevice()
		Next
	End Sub

	Public Sub OnResetDevice()
		For Each s As Sprite In {WorldSprite, ScreenSprite, HUDTextSprite}
			If Not s Is Nothing AndAlso Not s.Disposed Then s.OnResetDevice()
		Next
	End Sub

	Public Sub Dispose()
		For Each s As Sprite In {WorldSprite, ScreenSprite, HUDTextSprite}
			If Not s Is Nothing AndAlso Not s.Disposed Then s.Dispose()
		Next
	End Sub

	Private Function CreateText(ByVal message As String, ByVal font As Font, ByVal color As Color, ByVal x As Integer, ByVal y As Integer, ByVal hasShadow As Boolean, Optional ByVal offsetX As Integer = 0, Optional ByVal offsetY As Integer = 0) As TextDrawable
		Dim td As TextDrawable
		If hasShadow Then
			td = New TextWithShadowDrawable() With {
				.Message = message,
				.Font = font,
				.Color = color,
				.X = x,
				.Y = y,
				.XOffset = offsetX,
				.YOffset = offsetY
			}
		Else
			td = New TextDrawable() With {
				.Message = message,
				.Font = font,
				.Color = color,
				.X = x,
				.Y = y,
				.XOffset = offsetX,
				.YOffset = offsetY
			}
		End If
		Return td
	End Function

	Public Function AddWorldText(ByVal message As String, ByVal font As Font, ByVal color As Color, ByVal x As Integer, ByVal y As Integer, Optional ByVal hasShadow As Boolean = True, Optional ByVal singleFrame As Boolean = False, Optional ByVal offsetX As Integer = 0, Optional ByVal offsetY As Integer = 0) As TextDrawable
		Dim td As TextDrawable = CreateText(message, font, color, x, y, hasShadow, offsetX, offsetY)
		If singleFrame Then
			singleFrameWorldText.Push(td)
		Else
			worldText.Add(td)
		End If
		Return td
	End Function

	Public Function AddAlwaysShownWorldText(ByVal message As String, ByVal font As Font, ByVal color As Color, ByVal x As Integer, ByVal y As Integer, Optional ByVal hasShadow As Boolean = True, Optional ByVal singleFrame As Boolean = False, Optional ByVal offsetX As Integer = 0, Optional ByVal offsetY As Integer = 0) As TextDrawable
		Dim td As TextDrawable = CreateText(message, font, color, x, y, hasShadow, offsetX, offsetY)
		If singleFrame Then
			singleFrameWorldText.Push(td)
		Else
			alwaysShownWorldText.Add(td)
		End If
		Return td
	End Function

	Public Function AddScreenText(ByVal message As String, ByVal font As Font, ByVal color As Color, ByVal x As Integer, ByVal y As Integer, Optional ByVal hasShadow As Boolean = True, Optional ByVal singleFrame As Boolean = False) As TextDrawable
		Dim td As TextDrawable = CreateText(message, font, color, x, y, hasShadow)
		If singleFrame Then
			singleFrameScreenText.Push(td)
		Else
			screenText.Add(td)
		End If
		Return td
	End Function

	Public Function AddHUDText(ByVal message As String, ByVal font As Font, ByVal color As Color, ByVal x As Integer, ByVal y As Integer, Optional ByVal hasShadow As Boolean = True) As TextDrawable
		Dim td As TextDrawable = CreateText(message, font, color, x, y, hasShadow)
		HUDText.Push(td)
		Return td
	End Function

	Public Sub Draw(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, ByVal rotation As Single, ByVal drawStaticText As Boolean, Optional ByVal drawAnyMapText As Boolean = True)
		WorldSprite.Begin(SpriteFlags.AlphaBlend)
		Dim inverseTranslationMatrix As Matrix = Matrix.Translation(0 - x, 0 - y, 0)
		Dim rotationAndCenteringMatrix As Matrix = Matrix.Multiply(Matrix.RotationZ(rotation), Matrix.Translation(CSng(width / 2), CSng(height / 2), 0))
		Dim totalMatrix As Matrix = Matrix.Multiply(inverseTranslationMatrix, rotationAndCenteringMatrix)

		If drawStaticText Then
			For Each t As TextDrawable In worldText
				t.Draw(WorldSprite, totalMatrix, width, height)
			Next
		End If
		If drawAnyMapText Then
			For Each t As TextDrawable In alwaysShownWorldText
				t.Draw(WorldSprite, totalMatrix, width, height)
			Next
			While singleFrameWorldText.Count > 0
				singleFrameWorldText.Pop.Draw(WorldSprite, totalMatrix, width, height)
			End While
		End If
		WorldSprite.End()

		ScreenSprite.Begin(SpriteFlags.AlphaBlend)
		For Each t As TextDrawable In screenText
			t.Draw(ScreenSprite, Matrix.Identity, width, height)
		Next
		While singleFrameScreenText.Count > 0
			singleFrameScreenText.Pop.Draw(ScreenSprite, Matrix.Identity, width, height)
		End While
		ScreenSprite.End()
	End Sub

	Public Sub DrawHUDText(ByVal width As Integer, ByVal height As Integer)
		HUDTextSprite.Begin(SpriteFlags.AlphaBlend)
		While HUDText.Count > 0
			HUDText.Pop.Draw(HUDTextSprite, Matrix.Identity, width, height)
		End While
		HUDTextSprite.End()
	End Sub

End Class
