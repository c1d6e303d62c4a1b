''' <summary>
''' Each test shows the control on a real Form and reads what it painted back from the screen.
''' Mouse input goes through the control's own OnMouse* methods.
''' </summary>
Public Class AlertTests

    ''' <summary>
    ''' Subclass that exposes the protected OnMouse* handlers, so tests can drive hover, press,
    ''' release and leave at exact client coordinates without a real pointer.
    ''' </summary>
    Private Class TestAlert
        Inherits MSNPopUpAlert2Ctl

        Public Sub MouseTo(ByVal x As Integer, ByVal y As Integer)
            ' A move carries no button and a click count of 0, so the control sees plain hover.
            OnMouseMove(New MouseEventArgs(MouseButtons.None, 0, x, y, 0))
        End Sub

        Public Sub Press(ByVal x As Integer, ByVal y As Integer)
            ' Left button with a click count of 1, the same button that Release sends, so a Press
            ' then Release pair forms one full click.
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        End Sub

        Public Sub Release(ByVal x As Integer, ByVal y As Integer)
            OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
        End Sub

        Public Sub MouseOff()
            OnMouseLeave(EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' Expected close-glyph colours for the idle, hovered and pressed states, as sampled by Glyph.
    ''' </summary>
    Private Shared ReadOnly DefaultGlyph As Color = Color.FromArgb(96, 96, 96)
    Private Shared ReadOnly OverGlyph As Color = Color.FromArgb(255, 128, 0)
    Private Shared ReadOnly DownGlyph As Color = Color.FromArgb(0, 128, 0)

    ''' <summary>
    ''' Adds the alert to a new visible Form and lets it paint. The caller owns the returned form
    ''' and disposes it through Using.
    ''' </summary>
    Private Shared Function Show(ByVal alert As MSNPopUpAlert2Ctl) As Form
        Dim form As New Form()
        form.Controls.Add(alert)
        form.Show()
        Pump()
        Return form
    End Function

    Private Shared Sub Pump()
        ' Spins the message loop for 300 ms so that pending paints and invalidations reach the
        ' screen before anything is read back.
        Dim until As Date = Date.Now.AddMilliseconds(300)
        Do While Date.Now < until
            Application.DoEvents()
        Loop
    End Sub

    Private Shared Function Screen(ByVal alert As MSNPopUpAlert2Ctl) As Bitmap
        ' Pumps first because CopyFromScreen grabs whatever is on screen at that moment, not the
        ' control's own buffer.
        Pump()
        Dim shot As New Bitmap(alert.Width, alert.Height)
        Using g As Graphics = Graphics.FromImage(shot)
            g.CopyFromScreen(alert.PointToScreen(Point.Empty), Point.Empty, alert.Size)
        End Using
        Return shot
    End Function

    Private Shared Function Glyph(ByVal alert As MSNPopUpAlert2Ctl) As Color
        ' Samples (Width - 12, 13), the same point the close-button tests hover and click, so one
        ' pixel reports the glyph state. The ToArgb round trip turns the sample into a plain ARGB
        ' colour.
        Return Color.FromArgb(Screen(alert).GetPixel(alert.Width - 12, 13).ToArgb())
    End Function

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal name As IntPtr) As IntPtr
    Private Declare Function XResQueryClientResources Lib "libXRes.so.1" (ByVal display As IntPtr, ByVal xid As IntPtr, ByRef count As Integer, ByRef types As IntPtr) As Integer

    ''' <summary>
    ''' The number of resources (pictures, GCs, pixmaps...) that the X server holds for this
    ''' process. A Graphics from CreateGraphics that fills or draws text holds some until disposed.
    ''' </summary>
    Private Shared Function XResources(ByVal alert As MSNPopUpAlert2Ctl) As Integer
        Pump()
        Dim count As Integer, types As IntPtr, total As Integer = 0
        XResQueryClientResources(XOpenDisplay(IntPtr.Zero), alert.Handle, count, types)
        For i As Integer = 0 To count - 1
            ' Each returned entry is read as 16 bytes with its count at byte 8. The counts of all
            ' resource types are summed into one total.
            total += Runtime.InteropServices.Marshal.ReadInt32(types, i * 16 + 8)
        Next
        Return total
    End Function

    Private Shared Function Same(ByVal a As Color, ByVal b As Color) As Boolean
        ' Compares only R, G and B, so an alpha difference between a screen sample and a named
        ' colour does not fail the match.
        Return a.R = b.R AndAlso a.G = b.G AndAlso a.B = b.B
    End Function

    <Fact>
    Public Sub PaintsTitleBodyMessageAndDefaultGlyph()
        Dim alert As New TestAlert()
        alert.Text = "WWWWWWWW"
        Using Show(alert)
            Dim shot As Bitmap = Screen(alert)
            ' Title band and body are light gradients, not the RoyalBlue BackColor.
            Assert.True(shot.GetPixel(alert.Width - 30, 4).R > 150)
            ' The body is sampled near the bottom-left, away from the message text, so only the
            ' gradient decides the red channel.
            Assert.True(shot.GetPixel(10, alert.Height - 20).R > 150)
            Dim dark As Integer = 0
            ' Counts dark pixels in the band at y 50 to 75, 6 px in from each side. More than 20
            ' means the wide "WWWWWWWW" text was drawn there.
            For x As Integer = 6 To alert.Width - 7
                For y As Integer = 50 To 75
                    If shot.GetPixel(x, y).R < 100 Then dark += 1
                Next
            Next
            Assert.True(dark > 20, "message not painted")
            Assert.True(Same(DefaultGlyph, Glyph(alert)))
            ' Each paint releases the Graphics it draws with, the icon's included.
            alert.TitleImage = New Bitmap(16, 16)
            Dim before As Integer = XResources(alert)
            For i As Integer = 1 To 20
                alert.Text = "W" & i
            Next
            ' Twenty text changes each cause a repaint. A drift of at most 5 resources means no
            ' per-paint Graphics is left behind.
            Assert.InRange(XResources(alert) - before, -5, 5)
        End Using
    End Sub

    <Fact>
    Public Sub TitleSettersRaiseTitleChangedAndOpacityIsClamped()
        Dim alert As New TestAlert()
        Dim raised As Integer = 0
        AddHandler alert.TitleChanged, Sub(s, e) raised += 1
        alert.TitleText = "T"
        alert.TitleFont = New Font("Tahoma", 10)
        alert.TitleForeColor = Color.Red
        alert.TitleShadow = True
        alert.TitleShadowColor = Color.Gray
        alert.TitleAlignment = StringAlignment.Far
        alert.TitleForceAntiAlias = True
        ' Each of the seven title setters above raises TitleChanged exactly once.
        Assert.Equal(7, raised)
        alert.TitleImage = New Bitmap(16, 16)
        alert.TitleShadowOpacity = 150
        Assert.Equal(100, alert.TitleShadowOpacity)
        alert.TitleShadowOpacity = -5
        Assert.Equal(0, alert.TitleShadowOpacity)
        ' Still 7: setting TitleImage and TitleShadowOpacity raises no TitleChanged. Opacity is
        ' held to 0..100, so 150 reads back as 100 and -5 as 0.
        Assert.Equal(7, raised)
    End Sub

    <Fact>
    Public Sub TitleImageIsDrawnAtFiveFiveScaledTo16()
        Dim alert As New TestAlert()
        Dim image As New Bitmap(32, 32)
        Using g As Graphics = Graphics.FromImage(image)
            g.Clear(Color.Red)
        End Using
        Using Show(alert)
            alert.TitleImage = image
            Dim shot As Bitmap = Screen(alert)
            ' A 32×32 image drawn at (5, 5) and scaled to 16 covers pixels 5 through 20. So (6, 6)
            ' and (19, 19) fall inside it, while (3, 3) and (22, 22) fall outside.
            Assert.True(Same(Color.Red, shot.GetPixel(6, 6)))
            Assert.True(Same(Color.Red, shot.GetPixel(19, 19)))
            Assert.False(Same(Color.Red, shot.GetPixel(3, 3)))
            Assert.False(Same(Color.Red, shot.GetPixel(22, 22)))
        End Using
    End Sub

    <Fact>
    Public Sub TextAlignmentRowMovesTheTextHitRectangle()
        Dim alert As New TestAlert()
        alert.Text = "Hi"
        Dim clicks As Integer = 0
        AddHandler alert.TextClicked, Sub(s, e) clicks += 1
        Using Show(alert)
            Dim x As Integer = alert.Width \ 2
            Dim rows() As MSNPopUpAlert2Ctl.TextAlignments = {MSNPopUpAlert2Ctl.TextAlignments.TopCentre,
                MSNPopUpAlert2Ctl.TextAlignments.MidRight, MSNPopUpAlert2Ctl.TextAlignments.BottomLeft}
            ' Probe heights for the top, middle and bottom rows, in the same order as rows.
            Dim ys() As Integer = {32, alert.Height \ 2 + 5, alert.Height - 10}
            For row As Integer = 0 To 2
                alert.TextAlignment = rows(row)
                For i As Integer = 0 To 2
                    Dim before As Integer = clicks
                    ' Release alone is enough to raise TextClicked. With x at the centre for every
                    ' column tested, only the probe in the row that matches the alignment may
                    ' count a click.
                    alert.Release(x, ys(i))
                    Assert.Equal(If(i = row, before + 1, before), clicks)
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub LongTextIsClickableDownToTheBottomOfItsBox()
        Dim alert As New TestAlert()
        alert.Size = New Size(176, 200)
        alert.TextAlignment = MSNPopUpAlert2Ctl.TextAlignments.TopLeft
        ' Builds 100 repetitions of "word ", 500 characters in all. Wrapped at 176 px, the text
        ' runs far down the 200 px tall control.
        alert.Text = Replace(Space(100), " ", "word ")
        Dim clicks As Integer = 0
        AddHandler alert.TextClicked, Sub(s, e) clicks += 1
        Using Show(alert)
            ' The click at y 180 lands only if the text hit box grows with the wrapped text,
            ' rather than staying one line high.
            alert.Release(20, 180)
            Assert.Equal(1, clicks)
        End Using
    End Sub

    <Fact>
    Public Sub CloseButtonShowsItsStatesAndClicks()
        Dim alert As New TestAlert()
        Dim clicks As Integer = 0
        AddHandler alert.CloseButtonClick, Sub(s, e) clicks += 1
        Using Show(alert)
            Dim x As Integer = alert.Width - 12
            alert.MouseTo(x, 13)
            Assert.True(Same(OverGlyph, Glyph(alert)))
            ' Press switches the glyph to the down colour, and Release over the button brings it
            ' back to hover.
            alert.Press(x, 13)
            Assert.True(Same(DownGlyph, Glyph(alert)))
            alert.Release(x, 13)
            Assert.Equal(1, clicks)
            Assert.True(Same(OverGlyph, Glyph(alert)))
            alert.MouseOff()
            Assert.True(Same(DefaultGlyph, Glyph(alert)))
        End Using
    End Sub

    <Fact>
    Public Sub CloseButtonIgnoresAPressElsewhereAndAHiddenButton()
        Dim alert As New TestAlert()
        Dim clicks As Integer = 0
        AddHandler alert.CloseButtonClick, Sub(s, e) clicks += 1
        Using Show(alert)
            Dim x As Integer = alert.Width - 12
            ' The press starts outside the button, so the later release over it is not a click,
            ' even though hovering still shows the hover colour.
            alert.Press(20, 100)
            alert.MouseTo(x, 13)
            Assert.True(Same(OverGlyph, Glyph(alert)))
            alert.Release(x, 13)
            Assert.Equal(0, clicks)
            alert.MouseOff()
            alert.ShowCloseButton = False
            alert.Press(x, 13)
            alert.Release(x, 13)
            Assert.Equal(0, clicks)
            Dim shown As Color = Glyph(alert)
            ' With the button hidden, the sampled pixel matches none of the three glyph colours.
            Assert.False(Same(DefaultGlyph, shown) OrElse Same(OverGlyph, shown) OrElse Same(DownGlyph, shown))
        End Using
    End Sub

    <Fact>
    Public Sub CloseButtonHandlerMayCloseTheForm()
        Dim alert As New TestAlert()
        ' The form is not wrapped in Using because the handler closes it. Closing a shown modeless
        ' form disposes it, which the final assert relies on.
        Dim form As Form = Show(alert)
        AddHandler alert.CloseButtonClick, Sub(s, e) form.Close()
        alert.Press(alert.Width - 12, 13)
        alert.Release(alert.Width - 12, 13)
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub HyperlinkSetsTheCursorAndRaisesTextClicked()
        Dim alert As New TestAlert()
        alert.Text = "Link"
        alert.TextAsHyperlink = True
        alert.TextCursorIcon = Cursors.Hand
        Dim clicks As Integer = 0
        AddHandler alert.TextClicked, Sub(s, e) clicks += 1
        Using Show(alert)
            Dim x As Integer = alert.Width \ 2
            Dim y As Integer = alert.Height \ 2 + 5
            alert.MouseTo(x, y)
            Assert.Same(Cursors.Hand, alert.Cursor)
            alert.MouseTo(x, alert.Height - 10)
            ' Outside the text box, at the bottom probe height, the cursor falls back to Default.
            Assert.Same(Cursors.Default, alert.Cursor)
            alert.Release(x, y)
            Assert.Equal(1, clicks)
        End Using
    End Sub

    <Fact>
    Public Sub SizeBelowTheMinimumIsRaised()
        Dim alert As New TestAlert()
        alert.Size = New Size(100, 30)
        ' Each dimension is raised to its own minimum on its own: width 100 becomes 144 and height
        ' 30 becomes 64.
        Assert.Equal(New Size(144, 64), alert.Size)
    End Sub

End Class
