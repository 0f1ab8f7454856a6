' Stand-in for Managed DirectX (Microsoft.DirectX, Microsoft.DirectX.Direct3D and
' Microsoft.DirectX.DirectInput). It is not the real library: it holds only the members SelsaNix
' calls. It reports one adapter, device checks succeed (status 0), every factory returns an object
' and drawing calls draw nothing. Surfaces and textures hold their image as a System.Drawing bitmap,
' so loading, cutting and saving images works.

Namespace Microsoft.DirectX

    Public Structure Vector2
        Public X As Single
        Public Y As Single
        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single
        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    ''' <summary>
    ''' Row-vector transform (v' = v * M), kept to the 2D part the callers use: rotation about Z and
    ''' translation in X and Y.
    ''' </summary>
    Public Structure Matrix
        Public M11 As Single
        Public M12 As Single
        Public M21 As Single
        Public M22 As Single
        Public M41 As Single
        Public M42 As Single

        Public Shared ReadOnly Property Identity As Matrix
            Get
                Return New Matrix With {.M11 = 1, .M22 = 1}
            End Get
        End Property

        Public Shared Function Translation(x As Single, y As Single, z As Single) As Matrix
            Return New Matrix With {.M11 = 1, .M22 = 1, .M41 = x, .M42 = y}
        End Function

        Public Shared Function RotationZ(angle As Single) As Matrix
            Dim c = CSng(Math.Cos(angle))
            Dim s = CSng(Math.Sin(angle))
            Return New Matrix With {.M11 = c, .M12 = s, .M21 = -s, .M22 = c}
        End Function

        Public Shared Function Multiply(a As Matrix, b As Matrix) As Matrix
            Return New Matrix With {
                .M11 = a.M11 * b.M11 + a.M12 * b.M21, .M12 = a.M11 * b.M12 + a.M12 * b.M22,
                .M21 = a.M21 * b.M11 + a.M22 * b.M21, .M22 = a.M21 * b.M12 + a.M22 * b.M22,
                .M41 = a.M41 * b.M11 + a.M42 * b.M21 + b.M41, .M42 = a.M41 * b.M12 + a.M42 * b.M22 + b.M42}
        End Function
    End Structure

End Namespace

Namespace Microsoft.DirectX.DirectInput
    Public Class Device
    End Class
End Namespace

Namespace Microsoft.DirectX.Direct3D

    Public Enum Format
        Unknown = 0
        A8R8G8B8 = 21
        X8R8G8B8 = 22
    End Enum
    Public Enum DeviceType
        Hardware = 1
    End Enum
    Public Enum CreateFlags
        HardwareVertexProcessing = 64
    End Enum
    Public Enum SwapEffect
        Discard = 1
        Flip = 2
    End Enum
    Public Enum PresentInterval
        [Default] = 0
        Immediate = -2147483648
    End Enum
    Public Enum PresentFlag
        None = 0
    End Enum
    Public Enum RenderStates
        AlphaBlendEnable = 27
        SourceBlend = 19
        DestinationBlend = 20
        BlendOperation = 171
    End Enum
    Public Enum Blend
        SourceAlpha = 5
        InvSourceAlpha = 6
    End Enum
    Public Enum PrimitiveType
        PointList = 1
        LineList = 2
        LineStrip = 3
        TriangleList = 4
    End Enum
    Public Enum VertexFormats
        Transformed = 4
        Diffuse = 64
    End Enum
    Public Enum SpriteFlags
        None = 0
        AlphaBlend = 16
    End Enum
    Public Enum DrawTextFormat
        None = 0
    End Enum
    Public Enum Usage
        None = 0
    End Enum
    Public Enum Pool
        [Default] = 0
        Managed = 1
        Scratch = 3
    End Enum
    Public Enum Filter
        None = 1
    End Enum
    Public Enum ImageFileFormat
        Jpg = 1
    End Enum

    Public Class PresentParameters
        Public Property Windowed As Boolean
        Public Property SwapEffect As SwapEffect
        Public Property BackBufferFormat As Format
        Public Property PresentFlag As PresentFlag
        Public Property PresentationInterval As PresentInterval
    End Class

    Public Structure DisplayMode
        Public Width As Integer
        Public Height As Integer
        Public RefreshRate As Integer
        Public Format As Format
    End Structure

    Public Class AdapterDetails
        Public Property DeviceId As Integer
        Public Property Description As String
        Public Property DeviceName As String
    End Class

    Public Class AdapterInformation
        Public Property Adapter As Integer
        Public Property Information As New AdapterDetails With {.Description = "Stand-in adapter", .DeviceName = "STANDIN"}
        Public ReadOnly Property CurrentDisplayMode As DisplayMode
            Get
                Dim screen = Windows.Forms.Screen.PrimaryScreen.Bounds
                ' The refresh rate is fixed at 60 and the format at X8R8G8B8, whereas Managed
                ' DirectX reports the adapter's actual current mode.
                Return New DisplayMode With {.Width = screen.Width, .Height = screen.Height, .RefreshRate = 60, .Format = Format.X8R8G8B8}
            End Get
        End Property
    End Class

    Public NotInheritable Class Manager
        Public Shared ReadOnly Property Adapters As IList(Of AdapterInformation) = New List(Of AdapterInformation) From {New AdapterInformation}

        ''' <summary>
        ''' Gives true whatever the adapter, device type and formats; Managed DirectX returns false
        ''' when the adapter cannot use that device type with that pair of formats.
        ''' </summary>
        Public Shared Function CheckDeviceType(adapter As Integer, type As DeviceType, displayFormat As Format, backBufferFormat As Format, windowed As Boolean) As Boolean
            Return True
        End Function
    End Class

    Public Class DeviceLostException
        Inherits Exception
    End Class
    Public Class DeviceNotResetException
        Inherits Exception
    End Class

    ''' <summary>Base of the stand-in's resources: they only remember that they were disposed.</summary>
    Public Class Resource
        Implements IDisposable
        Public ReadOnly Property Disposed As Boolean
            Get
                Return _disposed
            End Get
        End Property
        Private _disposed As Boolean
        Public Sub OnLostDevice()
        End Sub
        Public Sub OnResetDevice()
        End Sub
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class

    Public Class Device
        Inherits Resource
        Public Property VertexFormat As VertexFormats

        ''' <summary>
        ''' An empty body: no device is made and nothing is checked, unlike Managed DirectX, which
        ''' throws when the device cannot be created.
        ''' </summary>
        Public Sub New(adapter As Integer, type As DeviceType, renderWindow As Windows.Forms.Control, flags As CreateFlags, ParamArray presentationParameters As PresentParameters())
        End Sub

        Public Function CheckCooperativeLevel(ByRef result As Integer) As Boolean
            result = 0
            Return True
        End Function

        Public Sub Reset(ParamArray presentationParameters As PresentParameters())
        End Sub
        Public Sub BeginScene()
        End Sub
        Public Sub EndScene()
        End Sub
        Public Sub Present()
        End Sub
        Public Sub SetRenderState(state As RenderStates, value As Object)
        End Sub
        Public Sub DrawUserPrimitives(type As PrimitiveType, primitiveCount As Integer, vertexStreamZeroData As Object)
        End Sub

        Public Function CreateOffscreenPlainSurface(width As Integer, height As Integer, format As Format, pool As Pool) As Surface
            ' The format and pool are ignored: the bitmap always has the System.Drawing default
            ' pixel format, whatever Format is asked for.
            Return New Surface(New Bitmap(width, height))
        End Function
    End Class

    Public Class CustomVertex
        Public Structure TransformedColored
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse
            Public X As Single
            Public Y As Single
            Public Z As Single
            Public Rhw As Single
            Public Color As Integer
        End Structure
    End Class

    Public Class Font
        Inherits Resource
        Public Sub New(device As Device, font As System.Drawing.Font)
        End Sub
        Public Function DrawText(sprite As Sprite, text As String, rect As Rectangle, format As DrawTextFormat, color As Color) As Integer
            ' Returns 0, whereas Managed DirectX returns the height of the text it drew.
            Return 0
        End Function
        Public Function DrawText(sprite As Sprite, text As String, x As Integer, y As Integer, color As Color) As Integer
            Return 0
        End Function
    End Class

    Public Class Sprite
        Inherits Resource
        Public Sub New(device As Device)
        End Sub
        Public Sub Begin(flags As SpriteFlags)
        End Sub
        Public Sub Draw(srcTexture As Texture, srcRectangle As Rectangle, center As Vector3, position As Vector3, color As Color)
        End Sub
        Public Sub [End]()
        End Sub
    End Class

    ''' <summary>An image in memory, or a reference to a texture's image that Dispose leaves alone.</summary>
    Public Class Surface
        Inherits Resource
        Friend ReadOnly Image As Bitmap
        Private ReadOnly _ownsImage As Boolean

        Friend Sub New(image As Bitmap, Optional ownsImage As Boolean = True)
            Me.Image = image
            _ownsImage = ownsImage
        End Sub

        Public Overrides Sub Dispose()
            If _ownsImage Then Image.Dispose()
            MyBase.Dispose()
        End Sub
    End Class

    ''' <summary>A texture of one level: its image is the surface of level 0.</summary>
    Public Class Texture
        Inherits Resource
        Private ReadOnly _level0 As Surface

        Public Sub New(device As Device, width As Integer, height As Integer, numLevels As Integer, usage As Usage, format As Format, pool As Pool)
            _level0 = New Surface(New Bitmap(width, height))
        End Sub

        Friend Sub New(image As Bitmap)
            _level0 = New Surface(image)
        End Sub

        ''' <summary>
        ''' Any level number gives the level-0 image, whereas Managed DirectX hands back the surface
        ''' of the mipmap level asked for.
        ''' </summary>
        Public Function GetSurfaceLevel(level As Integer) As Surface
            Return New Surface(_level0.Image, False)
        End Function

        Public Overrides Sub Dispose()
            _level0.Dispose()
            MyBase.Dispose()
        End Sub
    End Class

    Public NotInheritable Class TextureLoader
        Public Shared Function FromFile(device As Device, srcFile As String) As Texture
            Return New Texture(SurfaceLoader.LoadBitmap(srcFile))
        End Function
    End Class

    Public NotInheritable Class SurfaceLoader
        Friend Shared Function LoadBitmap(file As String) As Bitmap
            Using image As Image = Image.FromFile(file)
                Return New Bitmap(image)
            End Using
        End Function

        ''' <summary>Draws the image file into the surface at its top left corner, unscaled.</summary>
        Public Shared Sub FromFile(surface As Surface, srcFile As String, filter As Filter, colorKey As Integer)
            ' The filter and colorKey are ignored, so no colour is made transparent, unlike
            ' Managed DirectX, where pixels matching a nonzero colour key become transparent
            ' black.
            Using image As Bitmap = LoadBitmap(srcFile), g As Graphics = Graphics.FromImage(surface.Image)
                g.DrawImageUnscaled(image, 0, 0)
            End Using
        End Sub

        ''' <summary>
        ''' Copies the source rectangle to the top left corner of the destination, unscaled (the
        ''' only filter the callers use is None).
        ''' </summary>
        Public Shared Sub FromSurface(destSurface As Surface, srcSurface As Surface, srcRectangle As Rectangle, filter As Filter, colorKey As Integer)
            Using g As Graphics = Graphics.FromImage(destSurface.Image)
                g.Clear(Color.Black)
                g.DrawImage(srcSurface.Image, New Rectangle(Point.Empty, srcRectangle.Size), srcRectangle, GraphicsUnit.Pixel)
            End Using
        End Sub

        Public Shared Sub Save(destFile As String, destFormat As ImageFileFormat, srcSurface As Surface)
            ' Always writes a JPEG, ignoring destFormat, whereas Managed DirectX writes the file
            ' in the format passed.
            srcSurface.Image.Save(destFile, Imaging.ImageFormat.Jpeg)
        End Sub
    End Class

    Public Class Line
        Inherits Resource
        Public Property Width As Single = 1
        Public Sub New(device As Device)
        End Sub
        Public Sub Begin()
        End Sub
        Public Sub Draw(vertexList As Vector2(), color As Color)
        End Sub
        Public Sub [End]()
        End Sub
    End Class

End Namespace
