' Each test places the control on a 300x200 form, as a caller does.
Public Class VBUCTemplateTests
    Implements IDisposable

    ''' <summary>
    ''' The form's client area fixes the control's client size at 300 by 200, which the expected
    ''' bounds and pixels below rely on.
    ''' </summary>
    Private ReadOnly form As New Form With {.ClientSize = New Size(300, 200)}
    Private ReadOnly control As New VBUCTemplate With {.Dock = DockStyle.Fill}
    ''' <summary>
    ''' Event names go here in raise order, so sequence assertions also check that no extra event
    ''' fired.
    ''' </summary>
    Private ReadOnly raised As New List(Of String)

    Public Sub New()
        form.Controls.Add(control)
        AddHandler control.ImageChanging, Sub(s, e) raised.Add("ImageChanging")
        AddHandler control.ImageChanged, Sub(s, e) raised.Add("ImageChanged")
        AddHandler control.ScaleChanging, Sub(s, e) raised.Add("ScaleChanging")
        AddHandler control.ScaleChanged, Sub(s, e) raised.Add("ScaleChanged")
        AddHandler control.CanvasRedrawn, Sub(s, e) raised.Add("CanvasRedrawn")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
    End Sub

    ' A red picture whose bottom-right quarter is blue.
    Private Shared Function Picture(ByVal width As Integer, ByVal height As Integer) As Bitmap
        Dim result As New Bitmap(width, height)
        Using g As Graphics = Graphics.FromImage(result)
            g.Clear(Color.Red)
            ' Filling from the centre with the full width and height is clipped at the edges,
            ' leaving pixel (0,0) red and the bottom-right quarter blue.
            g.FillRectangle(Brushes.Blue, width \ 2, height \ 2, width, height)
        End Using
        Return result
    End Function

    <Fact>
    Public Sub SettingImageRaisesBothEventsAndSetsTheScrollRange()
        Dim newPicture As Bitmap = Picture(600, 400)
        Dim changed As VBUCTemplate.OControlEventArgs = Nothing
        AddHandler control.ImageChanged, Sub(s, e) changed = e

        control.Image = newPicture

        Assert.Equal({"ImageChanging", "ImageChanged"}, raised)
        Assert.Same(newPicture, changed.NewImage)
        ' OldImage is Nothing because a new control holds no image until a paint creates the blank
        ' page.
        Assert.Null(changed.OldImage)
        Assert.Equal(New Size(600, 400), control.AutoScrollMinSize)
    End Sub

    <Fact>
    Public Sub AHandlerThatCancelsStopsTheChangeEvenIfItClearsCancelAgain()
        Dim cancelThenClear = Sub(s As Object, e As VBUCTemplate.OControlEventArgs)
                                  e.Cancel = True
                                  e.Cancel = False
                              End Sub
        ' The constructor's recorders run first, so the Changing names are still logged before
        ' this handler cancels.
        AddHandler control.ImageChanging, cancelThenClear
        AddHandler control.ScaleChanging, cancelThenClear

        control.Image = Picture(600, 400)
        control.Scaling = 2

        ' The latched Cancelled flag blocks both changes, so no Changed event fires and the image
        ' stays Nothing.
        Assert.Null(control.Image)
        Assert.Equal(1.0, control.Scaling)
        Assert.Equal({"ImageChanging", "ScaleChanging"}, raised)
    End Sub

    <Fact>
    Public Sub SettingCancelOnAChangedEventThrows()
        ' ScaleChanged arguments are built with canCancel False, so the Cancel setter throws
        ' inside the handler and the exception escapes through Scaling.
        AddHandler control.ScaleChanged, Sub(s, e) e.Cancel = True

        Assert.Throws(Of ArgumentException)(Sub() control.Scaling = 2)
    End Sub

    <Fact>
    Public Sub LoadFileShowsThePicture()
        ' An existing path makes LoadFile skip the open dialog.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".png")
        Picture(600, 400).Save(path)
        Try
            control.LoadFile(path)
            Assert.Equal(New Size(600, 400), control.Image.Size)
            Assert.Equal(New Size(600, 400), control.AutoScrollMinSize)
            Assert.Equal({"ImageChanging", "ImageChanged"}, raised)
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ZoomMovesAndSizesChildControlsOncePerZoom()
        Dim button As New Button With {.Bounds = New Rectangle(100, 80, 40, 20)}
        control.Controls.Add(button)
        control.Image = Picture(600, 400)
        ' A full rebuild sets ImageBounds to (0,0,600,400), the rectangle the coming zoom records
        ' the button against.
        control.RefreshPreview(True)
        raised.Clear()

        ' Before m_Scaling changes, the button is recorded as (1/6, 0.2, 1/15, 0.05) of the 600 by
        ' 400 rectangle, at scroll 0.
        control.Scaling = 0.5
        control.RefreshPreview()

        Assert.Equal({"ScaleChanging", "ScaleChanged"}, raised.FindAll(Function(name) name.StartsWith("Scale")))
        Assert.Equal(New Rectangle(0, 0, 300, 200), control.ImageBounds)
        ' The replay multiplies those fractions by the new 300 by 200 rectangle: 300/6 is 50,
        ' 200*0.2 is 40, 300/15 is 20, 200*0.05 is 10.
        Assert.Equal(New Rectangle(50, 40, 20, 10), button.Bounds)

        button.Location = New Point(10, 10)
        ' The record was used up by the last replay, so this rebuild leaves the moved button
        ' alone.
        control.RefreshPreview(True)
        Assert.Equal(New Point(10, 10), button.Location)

        ' A zoom before the first paint has no image rectangle to record against.
        Using unpainted As New VBUCTemplate()
            Dim child As New Button With {.Bounds = New Rectangle(100, 80, 40, 20)}
            unpainted.Controls.Add(child)
            ' Dividing by the empty rectangle's zero width gives Single infinities rather than an
            ' exception, and no replay is armed.
            unpainted.Scaling = 2
            unpainted.RefreshPreview()
            Assert.Equal(New Rectangle(100, 80, 40, 20), child.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub ScalingIsClampedAndRoundedBeforeHandlersSeeIt()
        Dim seen As New List(Of Object)
        AddHandler control.ScaleChanging, Sub(s, e) seen.Add(e.NewValue)

        control.Scaling = 12
        control.Scaling = 15
        control.Scaling = 0.1
        control.Scaling = 1.234567

        Assert.Equal(New Object() {10.0, 10.0, 0.2, 1.2346}, seen)
        Assert.Equal(1.2346, control.Scaling)
        ' 15 clamps to the current 10, so only its ScaleChanged is left out.
        Assert.Equal(3, raised.FindAll(Function(name) name = "ScaleChanged").Count)
    End Sub

    <Fact>
    Public Sub MaxScrollIsNeverLessThanTheClientSize()
        ' No image has set the stored maxima yet, so both getters fall back to the client size.
        Assert.Equal(300, control.MaxScrollX)
        Assert.Equal(200, control.MaxScrollY)

        control.Image = Picture(600, 400)
        Assert.Equal(600, control.MaxScrollX)
        Assert.Equal(400, control.MaxScrollY)

        control.RefreshPreview()
        raised.Clear()
        ' The setter's own CalculateDimensions overwrites 50 with the image's scaled height, 400,
        ' but still requests a rebuild.
        control.MaxScrollY = 50
        control.RefreshPreview()
        Assert.Equal(400, control.MaxScrollY)
        Assert.Equal({"CanvasRedrawn"}, raised)
    End Sub

    <Fact>
    Public Sub PaintCopiesTheCanvasInViewAtTheScrollOffset()
        control.Image = Picture(600, 400)
        Dim shot As New Bitmap(300, 200)

        ' This first draw builds a 600 by 400 canvas with the picture at (0,0), so its top-left
        ' pixel is red.
        control.DrawToBitmap(shot, New Rectangle(0, 0, 300, 200))
        Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(0, 0).ToArgb())

        ' Scrolling to (300,200) moves the copied source window onto the blue quarter; the canvas
        ' is reused, so CanvasRedrawn fires once.
        control.AutoScrollPosition = New Point(300, 200)
        control.DrawToBitmap(shot, New Rectangle(0, 0, 300, 200))
        Assert.Equal(Color.Blue.ToArgb(), shot.GetPixel(0, 0).ToArgb())
        Assert.Equal({"ImageChanging", "ImageChanged", "CanvasRedrawn"}, raised)
    End Sub

    <Fact>
    Public Sub CanvasIsRebuiltOnlyWhenNeeded()
        Dim canvas As FieldInfo = GetType(VBUCTemplate).GetField("mPaintPic", BindingFlags.NonPublic Or BindingFlags.Instance)
        control.RefreshPreview()
        Dim replaced As Image = CType(canvas.GetValue(control), Image)
        control.RefreshPreview()
        Assert.Single(raised)

        control.RefreshPreview(True)
        Assert.Equal(2, raised.Count)
        ' A disposed GDI+ Bitmap throws ArgumentException on Width, showing the rebuild disposed
        ' the previous canvas.
        Assert.Throws(Of ArgumentException)(Function() replaced.Width)

        form.Show()
        raised.Clear()
        ' Refresh sets mNeedRedraw, and on a shown form the base Refresh paints at once, raising
        ' one CanvasRedrawn.
        control.Refresh()
        Assert.Equal({"CanvasRedrawn"}, raised)

        Dim last As Image = CType(canvas.GetValue(control), Image)
        form.Dispose()
        Assert.Throws(Of ArgumentException)(Function() last.Width)
    End Sub

    <Fact>
    Public Sub FullPaintCentresTheScaledImageOrMakesABlankPage()
        ' With no image, the rebuild assigns a white page of the client size straight to m_Image,
        ' without raising ImageChanging.
        control.RefreshPreview()
        Assert.Equal(New Size(300, 200), control.Image.Size)
        Assert.Equal(Color.White.ToArgb(), CType(control.Image, Bitmap).GetPixel(150, 100).ToArgb())

        control.Image = Picture(100, 50)
        control.Scaling = 1.5
        control.RefreshPreview()
        ' At 1.5 the picture is 150 by 75 on a 300 by 200 canvas: left 150 - 75 = 75, top 100 -
        ' 75\2 = 100 - 37 = 63.
        Assert.Equal(New Rectangle(75, 63, 150, 75), control.ImageBounds)
    End Sub

    <Fact>
    Public Sub ScrollTranslateOffsetsByTheScrollPosition()
        control.Image = Picture(600, 400)
        control.AutoScrollPosition = New Point(100, 50)

        Assert.Equal(New Rectangle(-100, -50, 300, 200), control.ScrollTranslate())
        ' A Rectangle works as the late-bound subject: 150 - 100 is 50 and 80 - 50 is 30, with its
        ' size unchanged.
        Assert.Equal(New Rectangle(50, 30, 40, 20), control.ScrollTranslate(New Rectangle(150, 80, 40, 20)))
    End Sub

    <Fact>
    Public Sub BoundDistanceTellsHowFarAPointLiesOutside()
        Dim rc As New Rectangle(10, 10, 100, 50)

        Assert.Equal(New Size(5, 70), control.BoundDistance(New Point(5, 130), rc))
        Assert.Equal(New Size(0, 0), control.BoundDistance(New Point(50, 30), rc))
        ' 120 lies past Right 110 by 10, and 5 lies above Top 10 by 5.
        Assert.Equal(New Size(10, 5), control.BoundDistance(120, 5, rc))
    End Sub

    <Fact>
    Public Sub ResizeShrinksToTheParentAndRebuildsTheCanvas()
        ' Without docking, the size set below is not overridden by layout, so the Resize handler's
        ' clamp shows.
        control.Dock = DockStyle.None
        control.RefreshPreview()
        raised.Clear()

        control.Size = New Size(500, 400)
        control.RefreshPreview()

        Assert.Equal(New Size(300, 200), control.Size)
        Assert.Equal({"CanvasRedrawn"}, raised)

        ' A picture that fitted before the control shrank can still be scrolled through.
        control.Image = Picture(250, 150)
        ' Shrinking does not recalculate the stored 250 and 150, and both still exceed the 200 by
        ' 100 client size.
        control.Size = New Size(200, 100)
        Assert.Equal(New Size(250, 150), New Size(control.MaxScrollX, control.MaxScrollY))
    End Sub

End Class
