/*
 * These xUnit tests drive a CSUCTemplate docked in a 300x200 form and check its events, scrolling,
 * zoom, canvas reuse and geometry helpers. xUnit builds a new instance for each test, so every
 * test starts with a fresh form, control and event log. The constructor subscribes recorders to
 * all five events, so assertions can compare the exact order events fired in. Pictures are red
 * with a blue lower-right quarter, so one pixel read shows which part of the canvas is on screen.
 * Dispose disposes the form, and with it the docked control.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using CtlTplCS;
using Xunit;

// Each test places the control on a 300x200 form, as a caller does.
public class CSUCTemplateTests : IDisposable
{
    readonly Form form = new Form { ClientSize = new Size(300, 200) };
    readonly CSUCTemplate control = new CSUCTemplate { Dock = DockStyle.Fill };
    /// <summary>
    /// Names are appended in firing order; handlers a test adds later run after these recorders.
    /// </summary>
    readonly List<string> raised = new List<string>();

    public CSUCTemplateTests()
    {
        form.Controls.Add(control);
        control.ImageChanging += (s, e) => raised.Add("ImageChanging");
        control.ImageChanged += (s, e) => raised.Add("ImageChanged");
        control.ScaleChanging += (s, e) => raised.Add("ScaleChanging");
        control.ScaleChanged += (s, e) => raised.Add("ScaleChanged");
        control.CanvasRedrawn += (s, e) => raised.Add("CanvasRedrawn");
    }

    public void Dispose()
    {
        form.Dispose();
    }

    // A red picture whose bottom-right quarter is blue.
    static Bitmap Picture(int width, int height)
    {
        var picture = new Bitmap(width, height);
        using (var g = Graphics.FromImage(picture))
        {
            g.Clear(Color.Red);
            // The fill runs past the bitmap edge and is clipped, so for 600x400 the blue spans x
            // 300..599 and y 200..399.
            g.FillRectangle(Brushes.Blue, width / 2, height / 2, width, height);
        }
        return picture;
    }

    [Fact]
    public void SettingImageRaisesBothEventsAndSetsTheScrollRange()
    {
        var picture = Picture(600, 400);
        CSUCTemplate.OControlEventArgs changed = null;
        control.ImageChanged += (s, e) => changed = e;

        control.Image = picture;

        Assert.Equal(new[] { "ImageChanging", "ImageChanged" }, raised);
        Assert.Same(picture, changed.NewImage);
        Assert.Null(changed.OldImage);
        // At scaling 1 the scroll range equals the picture size.
        Assert.Equal(new Size(600, 400), control.AutoScrollMinSize);
    }

    [Fact]
    public void AHandlerThatCancelsStopsTheChangeEvenIfItClearsCancelAgain()
    {
        // Each handler clears Cancel after setting it, so passing requires a veto to stick once
        // set.
        control.ImageChanging += (s, e) => { e.Cancel = true; e.Cancel = false; };
        control.ScaleChanging += (s, e) => { e.Cancel = true; e.Cancel = false; };

        control.Image = Picture(600, 400);
        control.Scaling = 2;

        Assert.Null(control.Image);
        Assert.Equal(1.0, control.Scaling);
        // Neither Changed event appears, so a vetoed change raises nothing after its Changing
        // event.
        Assert.Equal(new[] { "ImageChanging", "ScaleChanging" }, raised);
    }

    [Fact]
    public void SettingCancelOnAChangedEventThrows()
    {
        control.ScaleChanged += (s, e) => e.Cancel = true;

        Assert.Throws<ArgumentException>(() => control.Scaling = 2);
    }

    [Fact]
    public void LoadFileShowsAScrollablePicture()
    {
        // A GUID name keeps concurrent runs from sharing a file; the finally block removes it even
        // when an assertion fails.
        string path = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + ".png");
        Picture(600, 400).Save(path);
        try
        {
            control.Image = Picture(120, 80);
            control.LoadFile(path);
            Assert.Equal(new Size(600, 400), control.Image.Size);
            Assert.Equal(new Size(600, 400), control.AutoScrollMinSize);
            // One pair comes from the Image assignment and one from LoadFile.
            Assert.Equal(new[] { "ImageChanging", "ImageChanged", "ImageChanging", "ImageChanged" }, raised);

            // A missing name falls back to the one remembered from the call before.
            control.Image = Picture(120, 80);
            control.LoadFile(path + ".missing");
            // The size 600x400 shows the saved file was reloaded instead of the 120x80 picture
            // being kept.
            Assert.Equal(new Size(600, 400), control.Image.Size);
        }
        finally
        {
            File.Delete(path);
        }
    }

    [Fact]
    public void ZoomMovesAndSizesChildControlsOncePerZoom()
    {
        var button = new Button { Bounds = new Rectangle(100, 80, 40, 20) };
        control.Controls.Add(button);
        control.Image = Picture(600, 400);
        // A forced refresh paints first so an image rectangle exists, and clearing the log leaves
        // only events caused by the zoom.
        control.RefreshPreview(true);
        raised.Clear();

        control.Scaling = 0.5;
        control.RefreshPreview();

        Assert.Equal(new[] { "ScaleChanging", "ScaleChanged" }, raised.FindAll(name => name.StartsWith("Scale")));
        // At 0.5 the 600x400 picture becomes 300x200, exactly filling the client area from the
        // origin.
        Assert.Equal(new Rectangle(0, 0, 300, 200), control.ImageBounds);
        // Every coordinate of (100,80,40,20) is halved to (50,40,20,10).
        Assert.Equal(new Rectangle(50, 40, 20, 10), button.Bounds);

        button.Location = new Point(10, 10);
        control.RefreshPreview(true);
        // The moved button stays put, so a refresh without a new zoom does not move children
        // again.
        Assert.Equal(new Point(10, 10), button.Location);

        // A zoom before the first paint has no image rectangle to record against.
        using (var unpainted = new CSUCTemplate())
        {
            // This control is never refreshed, so after zooming to 2 the child must keep its
            // original bounds.
            var child = new Button { Bounds = new Rectangle(100, 80, 40, 20) };
            unpainted.Controls.Add(child);
            unpainted.Scaling = 2;
            unpainted.RefreshPreview();
            Assert.Equal(new Rectangle(100, 80, 40, 20), child.Bounds);
        }
    }

    [Fact]
    public void ScalingIsClampedAndRoundedBeforeHandlersSeeIt()
    {
        var seen = new List<object>();
        control.ScaleChanging += (s, e) => seen.Add(e.NewValue);

        // 12 and 15 both clamp to the upper bound 10, 0.1 is raised to the lower bound 0.2, and
        // 1.234567 is rounded to four places, 1.2346.
        control.Scaling = 12;
        control.Scaling = 15;
        control.Scaling = 0.1;
        control.Scaling = 1.234567;

        Assert.Equal(new object[] { 10.0, 10.0, 0.2, 1.2346 }, seen);
        Assert.Equal(1.2346, control.Scaling);
        // 15 clamps to the current 10, so only its ScaleChanged is left out.
        Assert.Equal(3, raised.FindAll(name => name == "ScaleChanged").Count);
    }

    [Fact]
    public void MaxScrollIsNeverLessThanTheClientSize()
    {
        // With no image the range falls back to the 300x200 client size.
        Assert.Equal(300, control.MaxScrollX);
        Assert.Equal(200, control.MaxScrollY);

        control.Image = Picture(600, 400);
        Assert.Equal(600, control.MaxScrollX);
        Assert.Equal(400, control.MaxScrollY);

        control.RefreshPreview();
        raised.Clear();
        // A limit of 50 is below the 400-pixel picture height, so the reported value stays 400;
        // the refresh raises only CanvasRedrawn.
        control.MaxScrollY = 50;
        control.RefreshPreview();
        Assert.Equal(400, control.MaxScrollY);
        Assert.Equal(new[] { "CanvasRedrawn" }, raised);
    }

    [Fact]
    public void PaintCopiesTheCanvasInViewAtTheScrollOffset()
    {
        control.Image = Picture(600, 400);
        var shot = new Bitmap(300, 200);

        control.DrawToBitmap(shot, new Rectangle(0, 0, 300, 200));
        Assert.Equal(Color.Red.ToArgb(), shot.GetPixel(0, 0).ToArgb());

        // Scrolling by the full surplus (600-300, 400-200) puts the blue quarter's corner at the
        // top-left pixel.
        control.AutoScrollPosition = new Point(300, 200);
        control.DrawToBitmap(shot, new Rectangle(0, 0, 300, 200));
        Assert.Equal(Color.Blue.ToArgb(), shot.GetPixel(0, 0).ToArgb());
        // Only one CanvasRedrawn appears across both captures, so scrolling reuses the existing
        // canvas.
        Assert.Equal(new[] { "ImageChanging", "ImageChanged", "CanvasRedrawn" }, raised);
    }

    [Fact]
    public void CanvasIsRebuiltOnlyWhenNeeded()
    {
        // The canvas lives in the private field paintPic, which is reached by reflection.
        var canvas = typeof(CSUCTemplate).GetField("paintPic", BindingFlags.NonPublic | BindingFlags.Instance);
        control.RefreshPreview();
        var replaced = (Image)canvas.GetValue(control);
        control.RefreshPreview();
        // The second plain refresh adds no event, so an existing canvas is not rebuilt.
        Assert.Single(raised);

        control.RefreshPreview(true);
        Assert.Equal(2, raised.Count);
        // Reading a property of a disposed System.Drawing image throws ArgumentException, which
        // shows a forced refresh disposes the old canvas.
        Assert.Throws<ArgumentException>(() => replaced.Width);

        form.Show();
        raised.Clear();
        control.Refresh();
        // Refresh paints the shown control, which redraws the canvas exactly once.
        Assert.Equal(new[] { "CanvasRedrawn" }, raised);

        var last = (Image)canvas.GetValue(control);
        form.Dispose();
        // Disposing the form also disposes the control's last canvas.
        Assert.Throws<ArgumentException>(() => last.Width);
    }

    [Fact]
    public void FullPaintCentresTheScaledImageOrMakesABlankPage()
    {
        control.RefreshPreview();
        Assert.Equal(new Size(300, 200), control.Image.Size);
        // With no image, a refresh makes a white page the size of the client area.
        Assert.Equal(Color.White.ToArgb(), ((Bitmap)control.Image).GetPixel(150, 100).ToArgb());

        control.Image = Picture(100, 50);
        control.Scaling = 1.5;
        control.RefreshPreview();
        // 100x50 at 1.5 is 150x75; centring in 300x200 gives x = (300-150)/2 = 75 and y =
        // (200-75)/2 = 62.5, expected as 63.
        Assert.Equal(new Rectangle(75, 63, 150, 75), control.ImageBounds);
        Assert.Equal(control.ImageBounds, control.ImageRect);
    }

    [Fact]
    public void ScrollTranslateOffsetsByTheScrollPosition()
    {
        control.Image = Picture(600, 400);
        control.AutoScrollPosition = new Point(100, 50);

        // A scroll position of (100,50) shifts the client rectangle to (-100,-50) and moves
        // (150,80) to (50,30).
        Assert.Equal(new Rectangle(-100, -50, 300, 200), control.ScrollTranslate());
        Assert.Equal(new Rectangle(50, 30, 40, 20), control.ScrollTranslate(new Rectangle(150, 80, 40, 20)));
        // An argument that is not a rectangle yields Rectangle.Empty.
        Assert.Equal(Rectangle.Empty, control.ScrollTranslate("no bounds"));
    }

    [Fact]
    public void BoundDistanceTellsHowFarAPointLiesOutside()
    {
        var rc = new Rectangle(10, 10, 100, 50);

        // The rectangle spans x 10..110 and y 10..60: (5,130) lies 5 to the left and 70 below, and
        // an inside point gives zero.
        Assert.Equal(new Size(5, 70), control.BoundDistance(new Point(5, 130), rc));
        Assert.Equal(new Size(0, 0), control.BoundDistance(new Point(50, 30), rc));
        // (120,5) lies 10 right of 110 and 5 above 10.
        Assert.Equal(new Size(10, 5), control.BoundDistance(120, 5, rc));
    }

    [Fact]
    public void ResizeShrinksToTheParentAndRebuildsTheCanvas()
    {
        // Undocking lets the size be set directly.
        control.Dock = DockStyle.None;
        control.RefreshPreview();
        raised.Clear();

        control.Size = new Size(500, 400);
        control.RefreshPreview();

        // The requested 500x400 is cut to the parent's 300x200 client area, which rebuilds the
        // canvas once.
        Assert.Equal(new Size(300, 200), control.Size);
        Assert.Equal(new[] { "CanvasRedrawn" }, raised);

        // A picture that fitted before the control shrank can still be scrolled through.
        control.Image = Picture(250, 150);
        control.Size = new Size(200, 100);
        // The 250x150 picture is larger than the 200x100 client, so the scroll range follows the
        // picture.
        Assert.Equal(new Size(250, 150), new Size(control.MaxScrollX, control.MaxScrollY));
    }
}
