''' <summary>
''' Draws a pop-up alert panel with a two-tone gradient title bar, an optional title image, an
''' owner-drawn close button and a body text area, all painted onto the control through
''' CreateGraphics rather than the PaintEventArgs surface. DrawText is the entry point for a full
''' repaint. It calls RefreshLayout for the frame and body gradients, then DrawTitle, which paints
''' the title band and ends by repainting the close button, and finally draws the body text. Mouse
''' handlers keep CloseButtonState and m_TextState in step with the pointer, redraw only the piece
''' whose state changed, and raise CloseButtonClick or TextClicked on release. Property setters
''' store their value and then repaint the affected region.
''' </summary>
Public Class MSNPopUpAlert2Ctl


#Region " Events "

    ''' <summary>
    ''' Raised from MouseUp only when the close button is shown and a press that reached the pressed
    ''' state is released over the button's hit box; the sender is passed through from the mouse
    ''' event.
    ''' </summary>
    Public Event CloseButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised on any mouse release inside the body text rectangle computed by the last DrawText
    ''' call, whichever mouse button was used.
    ''' </summary>
    Public Event TextClicked(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Raised by the title setters for font, anti-aliasing, shadow colour, text, fore colour,
    ''' shadow and alignment; TitleImage and TitleShadowOpacity redraw without raising it.
    ''' </summary>
    Public Event TitleChanged(ByVal sender As Object, ByVal e As System.EventArgs)

#End Region

#Region " Declarations "

    ''' <summary>
    ''' Also selects the embedded PNG in DrawCloseButton; the handlers compare against it so they
    ''' redraw the button only when the state actually changes.
    ''' </summary>
    Dim CloseButtonState As Integer = 0 '0 = Default, 1 = Over, 2 = Down
    ''' <summary>
    ''' Set when a press lands on the close button and cleared on every release, so dragging back
    ''' over the button while still held shows the pressed image instead of the hover image.
    ''' </summary>
    Dim isMouseDownCB As Boolean = False

#End Region

#Region " Default Controls "

    Public Sub New()
        MyBase.New()

        ' Defaults are filled in before InitializeComponent runs, so fields such as the title font
        ' and the close button flag already hold values by then.
        InitializeProperties()
        InitializeComponent()

        ' Smallest size the layout supports: the title band takes the top 24 pixels and the body
        ' rectangle starts at y 28; the Resize handler enforces the same limits.
        If Height < 64 Then Height = 64
        If Width < 144 Then Width = 144

    End Sub

    Private Sub InitializeProperties()
        ' Default title font; the body Font is set to this same object below, so both start out
        ' sharing one Font instance.
        m_TitleFont = New Font("Tahoma", 8.25, FontStyle.Regular, GraphicsUnit.Point)
        m_TitleForeColor = Color.MidnightBlue
        m_TitleText = "My MSN Alert"
        m_TitleAlignment = StringAlignment.Near
        m_TitleShadowColor = Color.Black
        m_TitleShadow = False
        m_ShowCloseButton = True
        m_TitleForceAntiAlias = False
        ' Percentage from 0 to 100, which DrawTitle turns into an alpha of 51 (20 * 255 / 100).
        m_TitleShadowOpacity = 20

        m_TextAlignment = TextAlignments.MidCentre
        Me.Text = "My MSN Alert Text"
        Me.ForeColor = Color.MidnightBlue
        Me.Font = m_TitleFont
        m_TextForceAntiAlias = False
        m_TextCursorIcon = Cursors.Default
    End Sub

#End Region

#Region " Properties "


    Dim m_TitleFont As Font
    Dim m_TitleText As String
    Dim m_TitleForeColor As Color
    Dim m_TitleAlignment As StringAlignment
    Dim m_TitleImage As Image
    Dim m_TitleShadow As Boolean
    Dim m_TitleShadowColor As Color
    Dim m_ShowCloseButton As Boolean
    Dim m_TitleForceAntiAlias As Boolean
    Dim m_TitleShadowOpacity As Integer
    ''' <summary>
    ''' Area the body text occupies, recomputed by each DrawText call and used by MouseMove and
    ''' MouseUp for hover and click detection on the text.
    ''' </summary>
    Dim m_TextPosition As Rectangle
    Dim m_TextAsHyperlink As Boolean
    Dim m_TextAlignment As TextAlignments
    Dim m_TextForceAntiAlias As Boolean
    Dim m_TextCursorIcon As Cursor
    ''' <summary>
    ''' True while the text is drawn in its underlined hover form; it only becomes true when
    ''' TextAsHyperlink is set.
    ''' </summary>
    Dim m_TextState As Boolean = False

    Public Property TextCursorIcon() As System.Windows.Forms.Cursor
        Get
            Return m_TextCursorIcon
        End Get
        Set(ByVal Value As System.Windows.Forms.Cursor)
            m_TextCursorIcon = Value
        End Set
    End Property

    Public Property TextAlignment() As TextAlignments
        Get
            Return m_TextAlignment
        End Get
        Set(ByVal Value As TextAlignments)
            m_TextAlignment = Value
            DrawText()
        End Set
    End Property

    Public Property TextForceAntiAlias() As Boolean
        Get
            Return m_TextForceAntiAlias
        End Get
        Set(ByVal Value As Boolean)
            m_TextForceAntiAlias = Value
            DrawText()
        End Set
    End Property

    Public Property TextAsHyperlink() As Boolean
        Get
            Return m_TextAsHyperlink
        End Get
        Set(ByVal Value As Boolean)
            ' Takes effect on the next pointer move over the text; no redraw happens here.
            m_TextAsHyperlink = Value
        End Set
    End Property

    Public Property TitleShadowOpacity() As Integer
        Get
            Return m_TitleShadowOpacity
        End Get
        Set(ByVal Value As Integer)
            ' Clamps to 0..100, e.g. 150 is stored as 100 and -5 as 0.
            If Value < 0 Then Value = 0 Else If Value > 100 Then Value = 100
            m_TitleShadowOpacity = Value
            DrawTitle()
        End Set
    End Property

    Public Property TitleFont() As Font
        Get
            Return m_TitleFont
        End Get
        Set(ByVal Value As Font)
            m_TitleFont = Value
            RaiseEvent TitleChanged(Me, EventArgs.Empty)
            DrawTitle()
        End Set
    End Property

    Public Property TitleForceAntiAlias() As Boolean
        Get
            Return m_TitleForceAntiAlias
        End Get
        Set(ByVal Value As Boolean)
            m_TitleForceAntiAlias = Value
            RaiseEvent TitleChanged(Me, EventArgs.Empty)
            DrawTitle()
        End Set
    End Property

    Public Property ShowCloseButton() As Boolean
        Get
            Return m_ShowCloseButton
        End Get
        Set(ByVal Value As Boolean)
            m_ShowCloseButton = Value
            ' RefreshLayout repaints the title band over the old button, DrawTitle then widens the
            ' title text by 16 pixels when the button is hidden, and DrawCloseButton(0) returns at
            ' once in that case.
            RefreshLayout()
            DrawTitle()
            DrawCloseButton(0)
        End Set
    End Property

    Public Property TitleShadowColor() As Color
        Get
            Return m_TitleShadowColor
        End Get
        Set(ByVal Value As Color)
            m_TitleShadowColor = Value
            RaiseEvent TitleChanged(Me, EventArgs.Empty)
            DrawTitle()
        End Set
    End Property

    Public Property TitleText() As String
        Get
            Return m_TitleText
        End Get
        Set(ByVal Value As String)
            m_TitleText = Value
            RaiseEvent TitleChanged(Me, EventArgs.Empty)
            DrawTitle()
        End Set
    End Property

    Public Property TitleForeColor() As Color
        Get
            Return m_TitleForeColor
        End Get
        Set(ByVal Value As Color)
            m_TitleForeColor = Value
            RaiseEvent TitleChanged(Me, EventArgs.Empty)
            DrawTitle()
        End Set
    End Property

    Public Property TitleShadow() As Boolean
        Get
            Return m_TitleShadow
        End Get
        Set(ByVal Value As Boolean)
            m_TitleShadow = Value
            RaiseEvent TitleChanged(Me, EventArgs.Empty)
            DrawTitle()
        End Set
    End Property

    Public Property TitleAlignment() As StringAlignment
        Get
            Return m_TitleAlignment
        End Get
        Set(ByVal Value As StringAlignment)
            m_TitleAlignment = Value
            RaiseEvent TitleChanged(Me, EventArgs.Empty)
            DrawTitle()
        End Set
    End Property

    Public Property TitleImage() As Image
        Get
            Return m_TitleImage
        End Get
        Set(ByVal Value As Image)
            m_TitleImage = Value
            DrawTitle()
        End Set
    End Property

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' The row part (Top, Mid, Bottom) picks the vertical alignment and the column part (Left,
    ''' Centre, Right) the horizontal alignment of the body text in DrawText.
    ''' </summary>
    Public Enum TextAlignments
        TopLeft
        TopCentre
        TopRight
        MidLeft
        MidCentre
        MidRight
        BottomLeft
        BottomCentre
        BottomRight
    End Enum

#End Region

#Region " Methods "

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Full repaint on every paint request, drawn through CreateGraphics rather than
        ' e.Graphics.
        DrawText()
    End Sub

    ''' <summary>
    ''' Underline draws the body text with an underlined copy of the control font, which is disposed
    ''' again at the end; the hover code passes True while the pointer is over hyperlink text.
    ''' </summary>
    Private Sub DrawText(Optional ByVal Underline As Boolean = False, Optional ByVal Over As Boolean = False)

        ' Background, frame and title are painted first so the text lands on top of freshly drawn
        ' gradients.
        RefreshLayout()
        DrawCloseButton(CloseButtonState)
        DrawTitle()

        Dim g As Graphics = Me.CreateGraphics
        If m_TextForceAntiAlias = False Then
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
        Else
            g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
        End If
        Dim b As Brush = New SolidBrush(Me.ForeColor)
        Dim s As New StringFormat(StringFormatFlags.LineLimit)
        s.Trimming = StringTrimming.EllipsisCharacter

        ' Two separate selects map the nine-way enum onto StringFormat's vertical and horizontal
        ' alignment, e.g. BottomRight gives LineAlignment Far and Alignment Far.
        Select Case m_TextAlignment
            Case TextAlignments.BottomLeft, TextAlignments.BottomCentre, TextAlignments.BottomRight
                s.LineAlignment = StringAlignment.Far
            Case TextAlignments.MidLeft, TextAlignments.MidCentre, TextAlignments.MidRight
                s.LineAlignment = StringAlignment.Center
            Case TextAlignments.TopLeft, TextAlignments.TopCentre, TextAlignments.TopRight
                s.LineAlignment = StringAlignment.Near
        End Select
        Select Case m_TextAlignment
            Case TextAlignments.TopCentre, TextAlignments.MidCentre, TextAlignments.BottomCentre
                s.Alignment = StringAlignment.Center
            Case TextAlignments.TopLeft, TextAlignments.MidLeft, TextAlignments.BottomLeft
                s.Alignment = StringAlignment.Near
            Case TextAlignments.TopRight, TextAlignments.MidRight, TextAlignments.BottomRight
                s.Alignment = StringAlignment.Far
        End Select

        Dim f As Font = Me.Font
        If Underline = True Then f = New Font(Me.Font, FontStyle.Underline)

        ' Measures the wrapped height at the body width, which is Width minus 6 pixels of margin
        ' on each side, and caps it to Height - 34, the body area from y 28 down to 6 pixels above
        ' the bottom edge.
        Dim r As SizeF = g.MeasureString(Me.Text, f, Width - 12)
        If r.Height > Height - 34 Then
            r.Height = Height - 34
        End If

        ' Works out where the text block sits for hit testing. With Height 100 and a measured
        ' height of 20, Center gives y 9 + 40 = 49, Near gives 28, and Far gives 100 - 6 - 20 =
        ' 74.
        Select Case s.LineAlignment
            Case StringAlignment.Center
                m_TextPosition = New Rectangle(6, 9 + ((Height - r.Height) / 2), Width - 12, r.Height)
            Case StringAlignment.Near
                m_TextPosition = New Rectangle(6, 28, Width - 12, r.Height)
            Case StringAlignment.Far
                m_TextPosition = New Rectangle(6, Height - 6 - r.Height, Width - 12, r.Height)
        End Select

        ' The string is drawn into the full body rectangle and placed by the StringFormat, which
        ' adds an ellipsis when the text overflows.
        g.DrawString(Me.Text, f, b, New Rectangle(6, 28, Width - 12, Height - 34), s)
        If Underline = True Then f.Dispose()
        s.Dispose()
        b.Dispose()
        g.Dispose()

    End Sub

    ''' <summary>
    ''' Paints the title band, then the title text with an optional shadow, then the title image if
    ''' one is set, and ends by redrawing the close button because the band fill covers the button's
    ''' area.
    ''' </summary>
    Private Sub DrawTitle()

        Dim br As Brush


        Dim R, G, B As Integer 'Create the colors with which to draw on.
        R = Me.BackColor.R
        G = Me.BackColor.G
        B = Me.BackColor.B
        Dim FC As Color
        ' Each channel is blended 30% from the back colour and 70% from white. For a channel of 0
        ' that is 0 * 0.3 + 255 * 0.7, about 178.5, which CInt turns into 178.
        FC = RGBx(Alpha(R, 255, 0.3), Alpha(G, 255, 0.3), Alpha(B, 255, 0.3)) 'Create a faded Color

        'Draw Top Half
        br = New Drawing2D.LinearGradientBrush(New Point(0, 1), New Point(0, 12), FC, Color.White)
        Dim tbg As Graphics = Me.CreateGraphics
        tbg.FillRectangle(br, 2, 2, Width - 4, 11)
        br.Dispose()

        'Draw Bottom Half
        br = New Drawing2D.LinearGradientBrush(New Point(0, 12), New Point(0, 23), Color.White, FC)
        tbg.FillRectangle(br, 2, 13, Width - 4, 11)

        br.Dispose()
        tbg.Dispose()


        Dim gr As Graphics
        gr = Me.CreateGraphics
        If m_TitleForceAntiAlias = False Then
            gr.TextRenderingHint = Drawing.Text.TextRenderingHint.SystemDefault
        Else
            gr.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
        End If

        br = New SolidBrush(m_TitleForeColor)

        Dim t As SizeF = gr.MeasureString(m_TitleText, m_TitleFont)

        Dim s As New StringFormat(StringFormatFlags.LineLimit)
        s.Alignment = m_TitleAlignment
        s.Trimming = StringTrimming.EllipsisCharacter
        s.LineAlignment = StringAlignment.Center

        ' Converts the opacity percentage to an alpha byte: 20 gives 20 * 255 / 100 = 51, and 100
        ' gives 255.
        Dim shadowAlpha As Integer = m_TitleShadowOpacity * 255 / 100
        Dim Shadow As Color = Color.FromArgb(shadowAlpha, m_TitleShadowColor)
        Dim sb As Brush = New SolidBrush(Shadow)

        ' 16 pixels when the close button is hidden and 0 when it is shown, so the title text may
        ' run into the space the button would take.
        Dim extraWidth As Integer = 16 * (1 - GetBooleanInt(m_ShowCloseButton))

        ' Keeps the title within the 24-pixel band; the rectangles centre it on y 13, or on y 14
        ' for the shadow, which is offset one pixel right and down.
        If t.Height > 20 Then t.Height = 20

        Try
            ' When no title image is set, reading its size throws and the Catch branch lays the
            ' title out from x 5 across Width - 26. Otherwise the title starts at x 24 across
            ' Width - 45, leaving room for the 16-pixel image drawn at x 5.
            Dim d As Integer = m_TitleImage.Size.Height
            If m_TitleShadow = True Then
                gr.DrawString(m_TitleText, m_TitleFont, sb, New RectangleF(25, (14 - t.Height / 2), (Width - 45) + extraWidth, t.Height), s)
            End If
            gr.DrawString(m_TitleText, m_TitleFont, br, New RectangleF(24, (13 - t.Height / 2), (Width - 45) + extraWidth, t.Height), s)
            DrawTitleImage()
        Catch ex As Exception
            If m_TitleShadow = True Then
                gr.DrawString(m_TitleText, m_TitleFont, sb, New RectangleF(6, (14 - t.Height / 2), (Width - 26) + extraWidth, t.Height), s)
            End If
            gr.DrawString(m_TitleText, m_TitleFont, br, New RectangleF(5, (13 - t.Height / 2), (Width - 26) + extraWidth, t.Height), s)
        End Try
        gr.Dispose()
        br.Dispose()
        sb.Dispose()
        s.Dispose()

        DrawCloseButton(CloseButtonState)

    End Sub
    ''' <summary>
    ''' Paints the body background as three gradient bands plus the frame and title band. With
    ''' Height 100 the inner height is 72, giving a middle band of 36 and outer bands of 18. The top
    ''' band fills y 25 to 45, the middle band runs from y 40 over 38 pixels, and the bottom band
    ''' from y 78 over 20 pixels.
    ''' </summary>
    Private Sub RefreshLayout()

        Dim br As Brush

        Dim R, G, B As Integer 'Create the colors with which to draw on.
        R = Me.BackColor.R
        G = Me.BackColor.G
        B = Me.BackColor.B
        Dim FC As Color
        FC = RGBx(Alpha(R, 255, 0.3), Alpha(G, 255, 0.3), Alpha(B, 255, 0.3)) 'Create a faded Color

        Dim innerWidth, innerHeight, middleBandHeight, topBandHeight As Integer
        innerWidth = Me.Width - 6
        innerHeight = Me.Height - 28

        ' The / division yields a Double that is rounded when assigned to an Integer: an inner
        ' height of 74 gives 37 here and 18.5 below, which becomes 18.
        middleBandHeight = innerHeight / 2
        topBandHeight = innerHeight / 4


        ' The middle band runs from white down to the faded colour, and the bottom band starts
        ' again from the faded colour, so the shading alternates down the body.
        br = New Drawing2D.LinearGradientBrush(New Point(0, topBandHeight + 22), New Point(0, middleBandHeight + topBandHeight + 26), Color.White, FC)
        Dim tbg As Graphics = Me.CreateGraphics
        tbg.FillRectangle(br, 3, (topBandHeight + 22), (innerWidth), (middleBandHeight + 2))
        br.Dispose()

        br = New Drawing2D.LinearGradientBrush(New Point(0, -topBandHeight + 24), New Point(0, (middleBandHeight - topBandHeight + 28)), FC, Color.White)
        tbg.FillRectangle(br, 3, 25, (innerWidth), (topBandHeight + 2))
        br.Dispose()

        br = New Drawing2D.LinearGradientBrush(New Point(0, topBandHeight + 24 + middleBandHeight - 1), New Point(0, middleBandHeight + topBandHeight + 24 + middleBandHeight + 1), FC, Color.White)
        tbg.FillRectangle(br, 3, topBandHeight + 24 + middleBandHeight, (innerWidth), (topBandHeight + 2))
        br.Dispose()


        'Draw the borders around the edge of the control
        Dim bp As New Pen(Me.BackColor)
        tbg.DrawRectangle(bp, 0, 0, Me.Width - 1, Me.Height - 1)
        bp.Dispose()

        ' Lighter border colour, blended 40% from white and 60% from the back colour. It is used
        ' for the outer top and left edges and for the inner bottom and right lines.
        Dim lp As New Pen(RGBx(Alpha(255, R, 0.4), Alpha(255, G, 0.4), Alpha(255, B, 0.4)))
        tbg.DrawLine(lp, 0, 0, Me.Width, 0)
        tbg.DrawLine(lp, 0, 0, 0, Me.Height)
        tbg.DrawRectangle(Pens.White, 1, 1, Me.Width - 3, Me.Height - 3)

        'Draw Top Half
        br = New Drawing2D.LinearGradientBrush(New Point(0, 1), New Point(0, 12), FC, Color.White)
        tbg.Dispose()
        tbg = Me.CreateGraphics
        tbg.FillRectangle(br, 2, 2, Width - 4, 11)
        br.Dispose()

        'Draw Bottom Half
        br = New Drawing2D.LinearGradientBrush(New Point(0, 12), New Point(0, 23), Color.White, FC)
        tbg.FillRectangle(br, 2, 13, Width - 4, 11)

        ' Inner frame around the body area, blended 20% from white and 80% from the back colour,
        ' drawn from y 24 to 3 pixels above the bottom.
        Dim ip As New Pen(RGBx(Alpha(255, R, 0.2), Alpha(255, G, 0.2), Alpha(255, B, 0.2)))
        tbg.DrawRectangle(ip, 2, 24, Width - 5, Height - 27)
        ip.Dispose()
        tbg.DrawLine(lp, 2, Height - 3, Width - 3, Height - 3)

        tbg.DrawLine(lp, Width - 3, 24, Width - 3, Height - 3)
        lp.Dispose()

        br.Dispose()
        tbg.Dispose()

    End Sub

    ''' <summary>
    ''' Repaints a 19-pixel-wide strip at the left of the title band and draws the title image
    ''' scaled to 16 by 16 at (5, 5); DrawTitle calls it after drawing the title text.
    ''' </summary>
    Private Sub DrawTitleImage()

        Dim R, G, B As Integer 'Create the colors with which to draw on.
        R = Me.BackColor.R
        G = Me.BackColor.G
        B = Me.BackColor.B
        Dim FC As Color
        FC = RGBx(Alpha(R, 255, 0.3), Alpha(G, 255, 0.3), Alpha(B, 255, 0.3)) 'Create a faded Color

        'Draw Top Half
        Dim br As Brush
        br = New Drawing2D.LinearGradientBrush(New Point(0, 1), New Point(0, 12), FC, Color.White)
        Dim tbg As Graphics = Me.CreateGraphics
        tbg.FillRectangle(br, 2, 2, 19, 11)
        br.Dispose()

        'Draw Bottom Half
        br = New Drawing2D.LinearGradientBrush(New Point(0, 12), New Point(0, 23), Color.White, FC)
        tbg.FillRectangle(br, 2, 13, 19, 11)

        br.Dispose()
        tbg.Dispose()

        Dim gr As Graphics = Me.CreateGraphics
        gr.DrawImage(m_TitleImage, New RectangleF(5, 5, 16, 16))
        gr.Dispose()

    End Sub

    ''' <summary>
    ''' Does nothing while the close button is hidden. Otherwise it repaints the 16-pixel strip of
    ''' title band under the button and draws the embedded PNG for the given state unscaled at
    ''' (Width - 18, 7): 0 default, 1 hover, 2 pressed.
    ''' </summary>
    Private Sub DrawCloseButton(ByVal State As Integer)

        If Not m_ShowCloseButton Then Exit Sub

        Dim R, G, B As Integer 'Create the colors with which to draw on.
        R = Me.BackColor.R
        G = Me.BackColor.G
        B = Me.BackColor.B
        Dim FC As Color
        FC = RGBx(Alpha(R, 255, 0.3), Alpha(G, 255, 0.3), Alpha(B, 255, 0.3)) 'Create a faded Color

        'Draw Top Half
        Dim br As Brush
        Dim tbg As Graphics
        br = New Drawing2D.LinearGradientBrush(New Point(0, 1), New Point(0, 12), FC, Color.White)
        tbg = Me.CreateGraphics
        tbg.FillRectangle(br, Width - 18, 2, 16, 11)
        br.Dispose()

        'Draw Bottom Half
        br = New Drawing2D.LinearGradientBrush(New Point(0, 12), New Point(0, 23), Color.White, FC)
        tbg.FillRectangle(br, Width - 18, 13, 16, 11)

        br.Dispose()
        tbg.Dispose()


        Dim resourceName As String = Nothing

        If State = 0 Then
            resourceName = "iComponentSuite.MSN2-CloseButton-Default.png"
        ElseIf State = 1 Then
            resourceName = "iComponentSuite.MSN2-CloseButton-Over.png"
        ElseIf State = 2 Then
            resourceName = "iComponentSuite.MSN2-CloseButton-Down.png"
        End If
        Dim resourceStream As System.IO.Stream

        ' Looks the name up among the manifest resources embedded in this assembly; the stream is
        ' read into an image, and both are disposed after drawing.
        resourceStream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(resourceName)

        Dim gr As Graphics = Me.CreateGraphics
        Dim img As Image = Drawing.Image.FromStream(resourceStream)
        gr.DrawImageUnscaled(img, New Point(Width - 18, 7))
        img.Dispose()
        resourceStream.Dispose()
        gr.Dispose()

    End Sub
    ''' <summary>
    ''' Linear blend of two channel values with weight O on C1: Alpha(100, 255, 0.3) gives 30 +
    ''' 178.5, about 208.5, which CInt turns into 208.
    ''' </summary>
    Private Function Alpha(ByVal C1 As Integer, ByVal C2 As Integer, ByVal O As Single) As Integer
        Return CInt((C1 * O) + (C2 * (1 - O)))
    End Function
    Private Function RGBx(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Color
        ' RGB packs the channels into a Win32 colour value, and FromWin32 turns that back into an
        ' opaque Color.
        Return ColorTranslator.FromWin32(RGB(R, G, B))
    End Function

#End Region

#Region " Events "

    ''' <summary>
    ''' Keeps the 144 by 64 minimum after any resize, then repaints everything because all layout
    ''' depends on Width and Height.
    ''' </summary>
    Private Sub MSNPopUpAlert2Ctl_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        If Height < 64 Then Height = 64
        If Width < 144 Then Width = 144
        DrawText()
    End Sub

    Private Sub MSNPopUpAlert2Ctl_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

        ' The close button hit box spans x from Width - 18 to Width - 6 and y from 7 to 19, e.g. x
        ' 126 to 138 at the minimum width of 144; MouseDown and MouseUp use the same test.
        If e.X >= Width - 18 And e.X <= Width - 6 Then
            If e.Y >= 7 And e.Y <= 19 Then
                If isMouseDownCB Then
                    If CloseButtonState <> 2 Then
                        DrawCloseButton(2)
                        CloseButtonState = 2
                    End If
                Else
                    If CloseButtonState <> 1 Then
                        DrawCloseButton(1)
                        CloseButtonState = 1
                    End If
                End If
            Else
                If CloseButtonState <> 0 Then
                    DrawCloseButton(0)
                    CloseButtonState = 0
                End If
            End If
        Else
            If CloseButtonState <> 0 Then
                DrawCloseButton(0)
                CloseButtonState = 0
            End If
        End If

        ' When TextAsHyperlink is set, entering the text underlines it once and switches the
        ' cursor; leaving the text triggers a full redraw that removes the underline and restores
        ' the default cursor.
        If m_TextPosition.Contains(e.Location) Then
            If m_TextState = False Then
                If m_TextAsHyperlink Then
                    DrawText(True, True)
                    m_TextState = True
                End If
                Me.Cursor = m_TextCursorIcon
            End If
        Else

            If m_TextState Then
                DrawText()
                m_TextState = False
            End If
            Me.Cursor = Cursors.Default

        End If


    End Sub

    ''' <summary>
    ''' Returns the close button and the text to their resting look when the pointer leaves the
    ''' control.
    ''' </summary>
    Private Sub MSNPopUpAlert2Ctl_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseLeave

        If CloseButtonState <> 0 Then
            DrawCloseButton(0)
            CloseButtonState = 0
        End If
        If m_TextState Then
            DrawText()
            m_TextState = False
        End If

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' A press on the button shows the pressed image at once and records that the press started
    ''' there.
    ''' </summary>
    Private Sub MSNPopUpAlert2Ctl_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If e.X >= Width - 18 And e.X <= Width - 6 Then
            If e.Y >= 7 And e.Y <= 19 Then
                If CloseButtonState <> 2 Then
                    DrawCloseButton(2)
                    CloseButtonState = 2
                End If
                isMouseDownCB = True
            End If
        End If
    End Sub

    Private Sub MSNPopUpAlert2Ctl_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseUp
        If e.X >= Width - 18 And e.X <= Width - 6 Then
            If e.Y >= 7 And e.Y <= 19 Then
                ' CloseButtonState is 2 only while the pointer is over the button with the press
                ' still held, so moving off and releasing elsewhere raises nothing.
                If CloseButtonState = 2 Then
                    If m_ShowCloseButton = True Then
                        RaiseEvent CloseButtonClick(sender, e)
                        ' A handler may close the form and so dispose this control.
                        If IsDisposed Then Exit Sub
                    End If
                End If
                ' After a release over the button the pointer is still there, so the hover image
                ' is shown.
                If CloseButtonState <> 1 Then
                    DrawCloseButton(1)
                    CloseButtonState = 1
                End If
            Else
                If CloseButtonState <> 0 Then
                    DrawCloseButton(0)
                    CloseButtonState = 0
                End If
            End If
        Else
            If CloseButtonState <> 0 Then
                DrawCloseButton(0)
                CloseButtonState = 0
            End If
        End If

        ' Uses the rectangle from the last DrawText call; TextClicked passes Me as sender, unlike
        ' CloseButtonClick.
        If m_TextPosition.Contains(e.Location) Then
            RaiseEvent TextClicked(Me, e)
        End If

        ' Cleared on every release, wherever it happens, so a later hover shows the hover image
        ' rather than the pressed one.
        isMouseDownCB = False

    End Sub
    ''' <summary>
    ''' Returns 1 for True and 0 for False, which DrawTitle uses to switch the extra title width on
    ''' or off.
    ''' </summary>
    Private Function GetBooleanInt(ByVal b As Boolean) As Integer

        If b = True Then
            Return 1

        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' A change to the body text goes straight to a full repaint.
    ''' </summary>
    Private Sub MSNPopUpAlert2Ctl_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.TextChanged
        DrawText()
    End Sub

#End Region

End Class
