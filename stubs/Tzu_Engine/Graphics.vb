' Stand-in for the Tzu engine's 2D drawing, glow and render states, which are not to be had: GDI+
' draws on the engine's current target bitmap. See README.md.

Namespace Graphics

    Public Enum eSpriteFlags
        None
    End Enum

    Public Class TZSprite
        Private mCanvas As System.Drawing.Graphics

        ''' <summary>Draws a render target's texture stretched to size, given in viewport pixels, on
        ''' the current target, tinted by the colour.</summary>
        Public Sub Render_Screen(ByVal texture As Texture.TZTexture, ByVal size As Vector2, ByVal argb As Integer)
            Dim target As Bitmap = TZEngine.GetInstance.Target
            Draw(texture.Bitmap, New RectangleF(0, 0, size.X * target.Width / TZEngine.GetInstance.Viewport_Width, size.Y * target.Height / TZEngine.GetInstance.Viewport_Height), Color.FromArgb(argb))
        End Sub

        Public Sub Render_Begin(ByVal flags As eSpriteFlags)
            mCanvas = System.Drawing.Graphics.FromImage(TZEngine.GetInstance.Target)
        End Sub

        ''' <summary>Fills the rectangle with the colour; 0 is transparent.</summary>
        Public Sub Draw2D(ByVal position As Vector2, ByVal size As Vector2, ByVal argb As Integer)
            Using brush As New SolidBrush(Color.FromArgb(argb))
                mCanvas.FillRectangle(brush, position.X, position.Y, size.X, size.Y)
            End Using
        End Sub

        Public Sub Render_End()
            mCanvas.Dispose()
            mCanvas = Nothing
        End Sub

        Public Sub Dispose()
            If mCanvas IsNot Nothing Then Render_End()
        End Sub

        ''' <summary>Draws the image on the current target, each channel scaled by the colour's;
        ''' blended over it only while the render state's alpha blend is on.</summary>
        Friend Shared Sub Draw(ByVal image As Bitmap, ByVal area As RectangleF, ByVal colour As Color)
            Dim matrix As New Imaging.ColorMatrix()
            matrix.Matrix00 = colour.R / 255.0F
            matrix.Matrix11 = colour.G / 255.0F
            matrix.Matrix22 = colour.B / 255.0F
            matrix.Matrix33 = colour.A / 255.0F
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(TZEngine.GetInstance.Target), attributes As New Imaging.ImageAttributes
                attributes.SetColorMatrix(matrix)
                If Not RenderState.TZRenderState.GetInstance.AlphaBlend Then g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                g.DrawImage(image, Rectangle.Round(area), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes)
            End Using
        End Sub
    End Class

    ''' <summary>The stand-in draws its text in the default font, so this keeps nothing.</summary>
    Public Class TZText
        Public Sub New(ByVal fontName As String, ByVal size As Single, ByVal style As FontStyle)
        End Sub
    End Class

    ''' <summary>A glow pass: what is drawn between Render_Begin and Render_End goes to its own small
    ''' bitmap, which Render_Screen lays over the target at the colour's strength.</summary>
    Public Class TZBlur
        Private ReadOnly mBitmap As Bitmap

        Public Sub New(ByVal width As Integer, ByVal height As Integer)
            mBitmap = New Bitmap(width, height)
        End Sub

        Public Sub Render_Begin()
            TZEngine.GetInstance.Target = mBitmap
        End Sub

        Public Sub Render_End(ByVal colour As Color, ByVal pass As Integer)
            TZEngine.GetInstance.Render_Begin()
        End Sub

        Public Sub Render_Screen(ByVal colour As Color, ByVal pass As Integer)
            Dim target As Bitmap = TZEngine.GetInstance.Target
            TZSprite.Draw(mBitmap, New RectangleF(0, 0, target.Width, target.Height), Color.FromArgb(CInt(colour.GetBrightness * 255), Color.White))
        End Sub

        Public Sub Dispose()
            mBitmap.Dispose()
        End Sub
    End Class

End Namespace

Namespace RenderState

    Public Enum eBlend_Operation
        Add
    End Enum

    Public Enum eBlend_Mode
        One
    End Enum

    Public Class TZRenderState
        Public Shared ReadOnly GetInstance As New TZRenderState
        Friend AlphaBlend As Boolean
        Private mKept As Boolean

        ''' <summary>Turns blending on or off and keeps the setting it replaces.</summary>
        Public Sub Set_AlphaBlend(ByVal enable As Boolean, ByVal operation As eBlend_Operation, ByVal source As eBlend_Mode, ByVal destination As eBlend_Mode, ByVal alphaEnable As Boolean)
            mKept = AlphaBlend
            AlphaBlend = enable
        End Sub

        Public Sub Resore_AlphaBlend()
            AlphaBlend = mKept
        End Sub
    End Class

End Namespace
