' A fixed-size card control that stores names, card data, a font, a style and a background image,
' and requests a repaint whenever one changes. Painting draws only a round logo anchored to the
' bottom-right corner. DrawBrandMark places an 86-pixel square there, DrawTemplateFace clips
' drawing to the circle inside it, and DrawTemplateLogoLayers fills stacked shapes in Light theme
' colours before DrawTemplateGlyphs outlines small marks on top. Every logo position is a fraction
' of that square, so the logo scales with the rectangle passed in.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class UserProfileCardControl
    Inherits Control

    ''' <summary>
    ''' Starts at 2, which Theme maps to Light. The Style setter can only store 0 or 1.
    ''' </summary>
    Private _style As Integer = 2
    Private _uiFont As Font
    Private _imageCache As Image
    Private _backgroundUrl As String
    Private _cardData As New UserProfileCardData()
    Private _primaryName As String = "未命名"
    Private _secondaryName As String = ""

    Public ReadOnly Property Theme As UiThemeBase
        Get
            ' Only 1 selects Dark; 0, the initial 2 and any other value select Light.
            Select Case _style
                Case 1
                    Return UiTheme.Dark
                Case Else
                    Return UiTheme.Light
            End Select
        End Get
    End Property

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CardData As UserProfileCardData
        Get
            Return _cardData
        End Get
        Set(value As UserProfileCardData)
            ' Null is replaced by an empty instance, so the getter never returns Nothing.
            _cardData = If(value, New UserProfileCardData())
            Invalidate()
        End Set
    End Property

    Public Property UiFont As Font
        Get
            ' With no font assigned, the control's own Font is returned.
            Return If(_uiFont, Font)
        End Get
        Set(value As Font)
            _uiFont = value
            Invalidate()
        End Set
    End Property

    <DefaultValue(2)>
    Public Property Style As Integer
        Get
            Return _style
        End Get
        Set(value As Integer)
            ' The value is clamped to 0..1, so 5 stores 1 (Dark) and -3 stores 0 (Light). A
            ' clamped value equal to the current one returns without repainting.
            value = Math.Max(0, Math.Min(1, value))
            If _style = value Then Return
            _style = value
            Invalidate()
        End Set
    End Property

    Public Property PrimaryName As String
        Get
            ' Blank names fall back to "未命名" in both the setter and the getter, so readers never
            ' see an empty primary name.
            Return If(String.IsNullOrWhiteSpace(_primaryName), "未命名", _primaryName)
        End Get
        Set(value As String)
            _primaryName = If(String.IsNullOrWhiteSpace(value), "未命名", value)
            Invalidate()
        End Set
    End Property

    Public Property SecondaryName As String
        Get
            Return _secondaryName
        End Get
        Set(value As String)
            ' Null is stored as an empty string.
            _secondaryName = If(value, "")
            Invalidate()
        End Set
    End Property

    Public Sub SetBackgroundImage(image As Image, url As String)
        _imageCache = image
        _backgroundUrl = If(url, "")
        ' Assigning a background image also resets BackColor to gray and treats a null URL as
        ' empty.
        BackColor = Color.Gray
        Invalidate()
    End Sub

    Public Sub New()
        ' OptimizedDoubleBuffer with AllPaintingInWmPaint avoids flicker from the layered drawing.
        ' UpdateStyles applies the new style bits immediately.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.Selectable, True)
        UpdateStyles()
        Size = New Size(320, 180)
        BackColor = Color.Gray
        ForeColor = Color.White
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim g = e.Graphics
        g.SmoothingMode = SmoothingMode.AntiAlias
        g.CompositingQuality = CompositingQuality.HighQuality
        g.InterpolationMode = InterpolationMode.HighQualityBicubic
        Dim rc = ClientRectangle

        DrawBrandMark(g, rc)
    End Sub

    Private Sub DrawBrandMark(g As Graphics, rc As Rectangle)
        ' The logo is 86 pixels square and inset 24 pixels from the right and bottom edges. On the
        ' default 320×180 client area it occupies (210, 70)–(296, 156).
        Dim logo = New Rectangle(rc.Right - 24 - 86, rc.Bottom - 24 - 86, 86, 86)
        DrawTemplateFace(g, logo)
    End Sub

    Private Sub DrawTemplateFace(g As Graphics, rc As Rectangle)
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim circle As Rectangle = rc

        Using clipPath As New GraphicsPath()
            clipPath.AddEllipse(circle)
            ' The current clip is saved and put back afterwards, so drawing after the logo is not
            ' confined to the circle. SetClip(path) replaces the clip rather than intersecting it.
            Using old As Region = g.Clip
                g.SetClip(clipPath)
                DrawTemplateLogoLayers(g, circle)
                g.Clip = old
            End Using
        End Using
    End Sub

    Private Sub DrawTemplateLogoLayers(g As Graphics, rc As Rectangle)
        Dim circle As Rectangle = rc
        Dim rx = circle.X
        Dim ry = circle.Y
        Dim rw = circle.Width
        Dim rh = circle.Height

        ' Keep the rounded clip for the static light face as well so it never
        ' draws as a square background behind the circular mask.
        Dim baseFill As Color = UiTheme.Light.BgCard
        Using brush As New SolidBrush(baseFill)
            g.FillEllipse(brush, circle)
        End Using

        ' These decorative layers intentionally use the same token-mixed colors
        ' as the template files, but they are clipped to the exact round image.
        Using brush As New SolidBrush(Color.FromArgb(130, 210, 66, 71))
            ' Alpha 130 of 255 lets the base fill show partly through this overlay.
            g.FillEllipse(brush, circle)
        End Using

        ' For the 86-pixel logo, halfWidth is CInt(60.2) = 60 and halfHeight is CInt(68.8) = 69.
        ' Polygon points are placed as fractions of these or of the full size.
        Dim halfWidth = CInt(rw * 0.70F)
        Dim halfHeight = CInt(rh * 0.80F)
        Dim rightPoints = {
            New PointF(rx + 0, ry + rh * 0.04F),
            New PointF(rx + halfWidth * 0.5F, ry),
            New PointF(rx + halfWidth, ry + rh * 0.34F),
            New PointF(rx + halfWidth * 0.69F, ry + rh * 0.50F),
            New PointF(rx + halfWidth * 0.9F, ry + rh - rh * 0.29F),
            New PointF(rx, ry + rh - rh * 0.33F)
        }
        Dim bottomPoints = {
            New PointF(rx, ry + rh - rh * 0.49F),
            New PointF(rx + rw * 0.26F, ry + rh - rh * 0.50F),
            New PointF(rx + rw * 0.5F, ry + rh),
            New PointF(rx, ry + rh)
        }
        ' Each channel is 0.55 × Primary + 0.55 × BgCard; MixColors below shows the arithmetic.
        Using brush As New SolidBrush(MixColors(UiTheme.Light.Primary, UiTheme.Light.BgCard, 0.55F, 0.55F))
            g.FillPolygon(brush, rightPoints)
        End Using
        Using brush As New SolidBrush(Color.FromArgb(130, 210, 66, 71))
            g.FillPolygon(brush, bottomPoints)
        End Using

        Dim accentPoints = {
            New PointF(rx + 0.74F * halfWidth, ry),
            New PointF(rx + halfWidth * 0.9F, ry),
            New PointF(rx + halfWidth, ry + 0.18F * halfHeight),
            New PointF(rx + halfWidth, ry + 0.32F * halfHeight),
            New PointF(rx + 0.76F * halfWidth, ry)
        }
        ' Weights 0.3 and 0.7 sum to 1, a true blend of Success toward BgCard.
        Using brush As New SolidBrush(MixColors(UiTheme.Light.Success, UiTheme.Light.BgCard, 0.3F, 0.7F))
            g.FillPolygon(brush, accentPoints)
        End Using

        ' This quad starts at the right polygon's fourth point and reaches its fifth, so the light
        ' patch sits on that polygon's inner edge.
        Dim whitePoints = {
            New PointF(rx + halfWidth * 0.69F, ry + rh * 0.50F),
            New PointF(rx + 1.15F * halfWidth * 0.69F, ry + 0.64F * rh * 0.50F),
            New PointF(rx + halfWidth * 0.9F, ry + (rh - rh * 0.29F)),
            New PointF(rx + 0.748F * halfWidth, ry + (rh - 0.32F * rh * 0.29F))
        }
        Using brush As New SolidBrush(UiTheme.Light.BgInput)
            g.FillPolygon(brush, whitePoints)
        End Using

        DrawTemplateGlyphs(g, circle)
    End Sub

    Private Sub DrawTemplateGlyphs(g As Graphics, rc As Rectangle)
        ' FromArgb(255, colour) forces the theme colours fully opaque for the strokes.
        Using cStrokePrimary As New Pen(Color.FromArgb(255, UiTheme.Light.Primary), 3.8F),
              cStrokeAccent As New Pen(Color.FromArgb(255, UiTheme.Light.Accent), 3.8F),
              cStrokeInfo As New Pen(Color.FromArgb(255, UiTheme.Light.Info), 3.0F)

            ' For the 86-pixel logo the mark starts at about (X + 45.6, Y + 41.7) and is
            ' CInt(13.76) = 14 pixels wide.
            Dim weightTopLeft = New PointF(rc.X + rc.Width * 0.53F, rc.Y + rc.Height * 0.485F)
            DrawWeightMark(g, weightTopLeft, CInt(rc.Width * 0.16F), cStrokeAccent, cStrokePrimary)

            Dim path As New GraphicsPath()
            path.FillMode = Drawing2D.FillMode.Winding

            ' For 86 pixels the circle is 10 pixels wide at offset (47, 30), and the square below
            ' is 9 pixels wide at (47, 56). Both are outlined with one DrawPath call.
            Dim circleSize = CInt(rc.Width * 0.12F)
            Dim circleX = CInt(rc.Width * 0.55F)
            Dim circleY = CInt(rc.Height * 0.35F)
            path.AddEllipse(rc.X + circleX, rc.Y + circleY, circleSize, circleSize)

            Dim squareSize = CInt(rc.Width * 0.1F)
            Dim squareX = CInt(rc.Width * 0.55F)
            Dim squareY = CInt(rc.Height * 0.65F)
            Dim squarePoints = {New Point(rc.X + squareX, rc.Y + squareY),
                                New Point(rc.X + squareX + squareSize, rc.Y + squareY),
                                New Point(rc.X + squareX + squareSize, rc.Y + squareY + squareSize),
                                New Point(rc.X + squareX, rc.Y + squareY + squareSize)}
            path.AddPolygon(squarePoints)

            g.DrawPath(cStrokeInfo, path)
            path.Dispose()
        End Using
    End Sub

    Private Shared Function MixColors(c1 As Color, c2 As Color, factor1 As Single, factor2 As Single) As Color
        ' Alpha comes from c1 alone. Each channel is a weighted sum, e.g. red 100 and 200 with
        ' 0.55 and 0.55 gives 55 + 110 = 165. FromArgb throws if a sum exceeds 255, e.g. two
        ' channels of 240 at 0.55 give 264, so callers must keep the weights low enough for their
        ' colours.
        Return Color.FromArgb(c1.A, CInt(c1.R * factor1 + c2.R * factor2), CInt(c1.G * factor1 + c2.G * factor2), CInt(c1.B * factor1 + c2.B * factor2))
    End Function

    Private Sub DrawWeightMark(g As Graphics, p As PointF, size As Integer, stroke As Pen, topStroke As Pen)
        ' A point at (0, 0) counts as empty, and nothing is drawn for it.
        If p.IsEmpty Then
            Return
        End If

        Dim w As Integer = size
        Dim dx = p.X
        Dim dy = p.Y

        Dim topCenter = New PointF(dx + w * 0.5F, dy)
        Dim rightCenter = New PointF(dx + w, dy + w * 0.5F)
        Dim bottomCenter = New PointF(dx + w * 0.5F, dy + w)
        Dim leftCenter = New PointF(dx, dy + w * 0.5F)
        Dim topInner = New PointF(dx + w * 0.5F, dy + w * 0.33F)
        Dim bottomInner = New PointF(dx + w * 0.5F, dy + w * 0.67F)

        ' The four lines join the midpoints of the square's sides, forming a diamond.
        g.DrawLine(stroke, topCenter, leftCenter)
        g.DrawLine(stroke, leftCenter, bottomCenter)
        g.DrawLine(stroke, bottomCenter, rightCenter)
        g.DrawLine(stroke, rightCenter, topCenter)

        ' The vertical line from top to bottom is drawn in three segments through the inner points
        ' at one third and two thirds of the height.
        g.DrawLine(topStroke, topCenter, topInner)
        g.DrawLine(topStroke, topInner, bottomInner)
        g.DrawLine(topStroke, bottomInner, bottomCenter)
    End Sub

End Class

''' <summary>The data a profile card shows beyond its names; the card draws nothing from it yet.</summary>
Public NotInheritable Class UserProfileCardData
End Class
