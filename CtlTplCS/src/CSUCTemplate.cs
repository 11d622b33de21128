using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;

namespace CtlTplCS
{
    public class CSUCTemplate : UserControl
    {
        #region Private Variables
        private float lastScale = 1;
        private Image paintPic = null;
        private bool needRedraw = true;
        private Image image = null;
        private int maxScrollX = 0;
        private int maxScrollY = 0;
        /// <summary>
        /// internally store the Scaling Factor for the image;
        /// </summary>
        private double scaling = 1.0d;
        private string fileName = "";
        private bool NeedScale = false;
        private bool InScale = false;
        private bool Painting = false;
        private System.ComponentModel.IContainer components = null;
        #endregion

        #region Events
        #region ImageChanging
        public delegate void UCDocEventHandler(object sender, OControlEventArgs e);
        public event UCDocEventHandler ImageChanging;
        #endregion
        #region ImageChanged
        public event UCDocEventHandler ImageChanged;
        #endregion
        #region CanvasRedrawn
        public event UCDocEventHandler CanvasRedrawn;
        #endregion
        #region ScaleChanging
        public event UCDocEventHandler ScaleChanging;
        #endregion
        #region ScaleChanged
        public event UCDocEventHandler ScaleChanged;
        #endregion

        #endregion

        #region Public Properties
        #region ImageBounds
        /// <summary>
        /// Get the Image Rectangle
        /// </summary>
        [Browsable(false)]
        public Rectangle ImageBounds
        {
            get
            {
                return imageRect;
            }
        }
        #endregion

        #region Scaling
        /// <summary>
        /// The scale factor for the image and all the Controls
        /// </summary>
        [Category("Appearance"), Description("The scale factor for the image and all the controls.")]
        [Browsable(true)]
        public double Scaling
        {
            get { return scaling; }
            set
            {
                OControlEventArgs sc;
                double oldScaling = scaling;
                // The requested scale is clamped to the range 0.2 to 10.0 and rounded to four
                // decimals before handlers see it, so for example 12 arrives as 10 and 0.123456 as
                // 0.2.
                if (value < 0.2) value = 0.2;
                if (value > 10.0) value = 10.0;

                value = Math.Round(value, 4);

                sc = new OControlEventArgs(oldScaling, value, true);
                if (ScaleChanging != null)
                {
                    ScaleChanging(this, sc);
                }
                // Handlers can cancel only while the event args allow it; Cancelled stays true
                // once Cancel has been set to true, even if it is later set back to false.
                if (sc.Cancelled) return;

                // The comparison uses the clamped and rounded value, so setting 15 when the scale
                // is already 10 changes nothing after ScaleChanging has been raised.
                if (value == scaling) return;

                // Control positions are recorded as ratios of the current imageRect before the
                // scale changes, and this must happen before the new scale is stored.
                ScaleControls(true);

                scaling = value;
                needRedraw = true;

                CalculateDimensions();
                Invalidate();

                sc = new OControlEventArgs(oldScaling, value, false);
                if (ScaleChanged != null)
                {
                    ScaleChanged(this, sc);
                }

            }
        }
        #endregion

        #region ImageRect
        /// <summary>
        /// Define the Image Rectangle.
        /// </summary>
        [Browsable(true), Category("Behavior"), Description("The image rectangle.")]
        public System.Drawing.Rectangle ImageRect
        {
            get { return imageRect; }
            internal set { imageRect = value; }
        }
        #endregion

        #region Image
        /// <summary>
        /// The image to be loaded (or saved) in the background
        /// </summary>
        [Browsable(true), Description("The image to be loaded (or saved) in the background"), Category("Behavior")]
        public Image Image
        {
            get { return image; }
            set
            {
                Image oldImage = image;
                // The scroll position is captured before the image changes and restored after the
                // recalculation, which resets the scroll range. It reads negative and is set
                // positive.
                Point scroll = this.AutoScrollPosition;

                // The Changing event gets the old and new image and may cancel; the Changed event
                // afterwards is built as not cancellable.
                OControlEventArgs sc = new OControlEventArgs(oldImage, value, true);
                if (ImageChanging != null) ImageChanging(this, sc);
                if (sc.Cancelled) return;

                image = value;
                Thread.Sleep(0);
                needRedraw = true;
                CalculateDimensions();
                Invalidate();

                sc = new OControlEventArgs(oldImage, value, false);
                this.AutoScrollPosition = new Point(-scroll.X, -scroll.Y);
                if (ImageChanged != null) ImageChanged(this, sc);

            }
        }

        #region LoadFile
        /// <summary>
        /// Load an image file and redraw the control.
        /// </summary>
        [Description("Load an image file and redraw the control.")]
        public void LoadFile(string fileName = "")
        {
            OpenFileDialog ofd;

            // A supplied name is kept only if the file exists; otherwise an earlier remembered
            // name is reused, and the dialog appears only when no name has ever been stored.
            if (fileName != "")
            {
                if (File.Exists(fileName))
                {
                    this.fileName = fileName;
                }
            }

            if (this.fileName == "")
            {
                using (ofd = new OpenFileDialog())
                {
                    if (ofd.ShowDialog() == DialogResult.OK)
                    {
                        this.fileName = ofd.FileName;
                    }
                    else return;
                }
            }

            if (File.Exists(this.fileName))
            {
                // The new Bitmap goes through the Image property, which raises ImageChanging and
                // ImageChanged and recalculates the scroll range.
                Image = new Bitmap(this.fileName);
            }
        }
        #endregion

        #endregion

        #region MaxScrollX
        /// <summary>
        /// maximum Horizontal Scroll value in Pixels;
        /// </summary>
        [Category("Design"), Description("Maximum Horizontal Scroll Value in Pixels."), Browsable(true)]
        public int MaxScrollX
        {
            get
            {
                // Never reports less than the client width, even when the stored value is
                // smaller because the image fits or there is none.
                if ((maxScrollX < ClientSize.Width)) return ClientSize.Width;
                else return maxScrollX;
            }
            set
            {
                maxScrollX = value;
                needRedraw = true;
                CalculateDimensions();
                Invalidate();
            }
        }
        #endregion

        #region MaxScrollY
        /// <summary>
        /// maximum Vertical Scroll value in Pixels;
        /// </summary>
        [Category("Design"), Description("Maximum Vertical Scroll Value in Pixels."), Browsable(true)]
        public int MaxScrollY
        {
            get
            {
                // Never reports less than the client height, even when the stored value is
                // smaller because the image fits or there is none.
                if ((maxScrollY < ClientSize.Height)) return ClientSize.Height;
                else return maxScrollY;
            }
            set
            {
                maxScrollY = value;
                needRedraw = true;
                CalculateDimensions();
                Invalidate();
            }
        }
        #endregion

        #endregion

        #region Public Functions

        #region ScrollTranslate
        /// <summary>
        /// Get the rectangle comprising the visible portion of the control scrollable area.
        /// Optionally, pass a subject (control); its bounds are returned offset by the
        /// scroll position, or an empty rectangle if the subject lacks those members.
        /// </summary>
        public Rectangle ScrollTranslate(dynamic subject = null)
        {
            int left = 0, top = 0, width = 0, height = 0;

            // Without a subject the result is the visible area: the current AutoScrollPosition,
            // which WinForms reports as negative or zero, plus the client size.
            if (subject == null)
            {
                left = AutoScrollPosition.X;
                top = AutoScrollPosition.Y;
                width = ClientSize.Width;
                height = ClientSize.Height;
            }
            else
            {
                // The subject is dynamic, so a missing Left, Top, Width or Height fails at run
                // time; that failure is caught and an empty rectangle is returned.
                try
                {
                    left = AutoScrollPosition.X + subject.Left;
                    top = AutoScrollPosition.Y + subject.Top;

                    width = subject.Width;
                    height = subject.Height;
                }
                catch (Exception )
                {
                    return Rectangle.Empty;
                }
            }
            return new Rectangle(left, top, width, height);
        }
        #endregion

        #region CalculateDimensions

        /// <summary>
        /// recalculate scrollable area sizes
        /// </summary>
        public void CalculateDimensions()
        {
            int width = 0;
            int height = 0;

            SuspendLayout();


            // With no image, scrolling is turned off completely and the method returns early,
            // still balancing SuspendLayout with ResumeLayout.
            if (image == null)
            {
                AutoScrollMinSize = Size.Empty;
                HScroll = false;
                VScroll = false;
                AutoScroll = false;
                ResumeLayout();
                return;
            }
            // calculate adjusted image for the scale factor
            width = (int)(image.Width * scaling);
            height = (int)(image.Height * scaling);
            // set the control size to the minimum...

            if (height > ClientSize.Height)
            {
                VScroll = true;
            }
            else
            {
                VScroll = false;
            }

            if (width > ClientSize.Width)
            {
                HScroll = true;
            }
            else
            {
                HScroll = false;
            }

            ResumeLayout();

            // AutoScroll is switched off and on again before AutoScrollMinSize is assigned, so the
            // scroll range is rebuilt from the new size. Each side keeps its scaled size even where
            // it fits the client area now, so the scroll range still holds after a resize.
            AutoScroll = false;
            AutoScroll = true;
            AutoScrollMinSize = new Size(width, height);
            // maxScrollX and maxScrollY become the scaled image size; the MaxScroll getters report
            // at least the client size.
            maxScrollX = width;
            maxScrollY = height;
        }
        #endregion

        #region BoundDistance
        public Size BoundDistance(int left, int top, Rectangle rc)
        {
            return BoundDistance(new Point(left, top), rc);
        }

        public Size BoundDistance(Point pt, Rectangle rc)
        {
            int x = 0;
            int y = 0;


            // A point exactly on the left or top edge counts as outside at distance 0; a point
            // inside the rectangle also gives 0 on that axis.
            if (pt.X <= rc.Left)
            {
                x = rc.Left - pt.X;
            }

            else if (pt.X > rc.Right)
            {
                // A point at 120 against a rectangle whose Right is 100 gives a horizontal
                // distance of 20.
                x = pt.X - rc.Right;
            }
            if (pt.Y <= rc.Top)
            {
                y = rc.Top - pt.Y;
            }

            else if (pt.Y > rc.Bottom)
            {
                y = pt.Y - rc.Bottom;
            }

            return new Size(x, y);
        }
        #endregion

        #region SetLastScale
        /// <summary>
        /// Set Last Scale factor
        /// </summary>	
        protected void SetLastScale(float value)
        {
            lastScale = value;
        }
        #endregion

        #region ScaleControls
        protected void ScaleControls(bool Record = false)
        {
            int i = 0;
            float l, t, w, h;
            int left, top;

            // InScale stops re-entry when SetBounds on a child raises layout events that come back
            // here.
            if (InScale) return;

            InScale = true;
            // we are being told to record the Control Sizes and Locations
            // to be stored as portions of the base image.
            if (Record)
            {
                // One ratio slot per child, filled in the order of Controls; the replay branch
                // walks the same order, so adding or removing children in between misaligns the
                // slots.
                cRatios = new RectangleF[Controls.Count];

                foreach (Control c in Controls)
                {
                    // Adding the scroll values turns the child's on-screen position into a
                    // position on the full canvas.
                    left = c.Left + HorizontalScroll.Value;
                    top = c.Top + VerticalScroll.Value;

                    l = (float)(left - imageRect.Left) / imageRect.Width;
                    t = (float)(top - imageRect.Top) / imageRect.Height;
                    w = (float)c.Width / imageRect.Width;
                    h = (float)c.Height / imageRect.Height;

                    // The ratios are fractions, so they are kept in a RectangleF.
                    cRatios[i] = new RectangleF(l, t, w, h);

                    i++;
                }
                // Marks that ratios exist, so the replay branch does not index a null cRatios.
                // Before the first full paint imageRect is empty and the ratios are not fractions,
                // so the children stay where they are.
                NeedScale = imageRect.Width > 0 && imageRect.Height > 0;
            }
            else
            {
                // we are being told to scale the controls to match the image
                // after scaling
                if (NeedScale)
                {
                    foreach (Control c in Controls)
                    {
                        l = imageRect.Left + imageRect.Width * cRatios[i].Left;
                        t = imageRect.Top + imageRect.Height * cRatios[i].Top;

                        w = imageRect.Width * cRatios[i].Width;
                        h = imageRect.Height * cRatios[i].Height;

                        // The scroll offset is subtracted again to turn canvas positions back into
                        // on-screen positions.
                        l = l - HorizontalScroll.Value;
                        t = t - VerticalScroll.Value;

                        c.SuspendLayout();
                        c.SetBounds((int)l, (int)t, (int)w, (int)h);
                        c.ResumeLayout();

                        c.Invalidate();
                        i++;
                    }
                    // Each record is applied once, so a child added later is not matched to an
                    // old slot.
                    NeedScale = false;
                }
            }
            InScale = false;
        }
        #endregion

        #region OnMouseWheel
        protected override void OnMouseWheel(MouseEventArgs e)
        {
            base.OnMouseWheel(e);
        }
        #endregion

        #region OnResize
        protected override void OnResize(EventArgs e)
        {
            // Without a parent, the size clamp and redraw flag are skipped; the base resize
            // handling still runs.
            if (Parent == null) { base.OnResize(e); return; }

            SuspendLayout();

            // The control is kept no larger than its parent's client area; changing Width or
            // Height here raises a nested resize.
            if (Width > Parent.ClientSize.Width) Width = Parent.ClientSize.Width;
            if (Height > Parent.ClientSize.Height) Height = Parent.ClientSize.Height;

            needRedraw = true;

            ResumeLayout();

            Invalidate();

            base.OnResize(e);
        }
        #endregion

        #region Refresh
        public new void Refresh()
        {
            // Forces the canvas to be rebuilt from the image, not just copied again from the
            // cached bitmap.
            needRedraw = true;
            base.Refresh();
        }
        #endregion

        #region RefreshPreview
        public void RefreshPreview(bool FullRefresh = false)
        {
            // Without FullRefresh the call does nothing unless a rebuild is already pending; it
            // only rebuilds the cached canvas and does not paint to the screen.
            if (FullRefresh) needRedraw = true;
            InternalPaint(null, false);
        }
        #endregion

        #region FullPaint
        protected void FullPaint()
        {
            Graphics buildG;
            int left = 0;
            int top = 0;
            int canvasWidth, canvasHeight;
            int scaledWidth = 0;
            int scaledHeight = 0;

            Rectangle rc;
            SolidBrush backBrush;

            // With no image, a white bitmap the size of the client area is created and kept as the
            // image, so after the first paint Image is no longer null.
            if (image == null)
            {
                image = new Bitmap(ClientRectangle.Width, ClientRectangle.Height,
                 System.Drawing.Imaging.PixelFormat.Format32bppArgb);

                buildG = Graphics.FromImage(image);
                buildG.Clear(Color.White);
                buildG.Dispose();
            }
            backBrush = new SolidBrush(BackColor);
            // calculate adjusted image for the scale factor
            scaledWidth = (int)(Image.Width * scaling);
            scaledHeight = (int)(Image.Height * scaling);

            canvasWidth = scaledWidth;
            canvasHeight = scaledHeight;

            // The canvas never gets smaller than the client area, so the OnPaint copy always has
            // enough source pixels when the image is smaller than the view.
            if (ClientRectangle.Width > canvasWidth) canvasWidth = ClientRectangle.Width;
            if (ClientRectangle.Height > canvasHeight) canvasHeight = ClientRectangle.Height;

            rc = new Rectangle(0, 0, canvasWidth, canvasHeight);

            // A new canvas bitmap replaces paintPic on each full paint; the old one is disposed.
            if (paintPic != null) paintPic.Dispose();
            paintPic = new Bitmap(canvasWidth, canvasHeight, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            buildG = Graphics.FromImage(paintPic);
            buildG.FillRectangle(backBrush, rc);
            backBrush.Dispose();

            // Centres the scaled image in a canvas at least as large as the client area; with a
            // 400 by 300 client and a 200 by 100 scaled image, left is 200 - 100 = 100 and top is
            // 150 - 50 = 100.
            left = (canvasWidth / 2) - (scaledWidth / 2);
            top = (canvasHeight / 2) - (scaledHeight / 2);

            // imageRect is only assigned here, so ImageBounds and ScaleControls see the layout of
            // the most recent full paint, not of a scale that has been set but not yet painted.
            imageRect = new Rectangle(left, top, scaledWidth, scaledHeight);


            buildG.DrawImage(image, imageRect);

            buildG.Dispose();
        }
        #endregion

        #region OnPaint
        protected override void OnPaint(PaintEventArgs e)
        {
            // Guards against re-entry while a paint is in progress, since handlers of
            // CanvasRedrawn run inside InternalPaint and may trigger further painting.
            if (Painting) return;

            Painting = true;

            // The Graphics argument is not used for drawing; this call only rebuilds paintPic when
            // needRedraw is set, so the copy below always has a current bitmap.
            InternalPaint(e.Graphics, false);

            // paintPic can be larger than the client area, so the source rectangle starts at the
            // current scroll values to copy only the part in view; the destination always covers
            // the whole client area.
            e.Graphics.DrawImage(paintPic, new Rectangle(0, 0, ClientRectangle.Width, ClientRectangle.Height),
                new Rectangle(HorizontalScroll.Value, VerticalScroll.Value, ClientRectangle.Width, ClientRectangle.Height),
                GraphicsUnit.Pixel);

            Painting = false;
        }
        #endregion

        #region InternalPaint
        protected void InternalPaint(Graphics g = null, bool forPreview = false)
        {
            // The rebuild is skipped unless a property or resize set needRedraw, so repeated
            // paints reuse the cached paintPic and CanvasRedrawn is raised once per rebuild.
            if (needRedraw)
            {
                FullPaint();
                ScaleControls();

                if (CanvasRedrawn != null)
                {
                    CanvasRedrawn(this, new OControlEventArgs(false));
                }
                // Cleared only after handlers return, so a handler that sets needRedraw again has
                // its request overwritten.
                needRedraw = false;
            }
        }
        #endregion

        #endregion

        #region Stuff for the tracking...

        #region OControlEventArgs
        /// <summary>
        /// OControlEventArgs is the Event Arguments for the UC events generated.
        /// </summary>
        public class OControlEventArgs : EventArgs
        {
            private Point location;
            private Size size;

            #region Public Properties
            #region Bounds
            /// <summary>
            /// Bounds is the rectangle of the control if needed.
            /// </summary>
            public Rectangle Bounds
            {
                get
                {
                    return new Rectangle(location, size);
                }
            }
            #endregion
            #region OldValue
            /// <summary>
            /// OldValue can be used to communicate a prior value when events are fired.
            /// </summary>
            public object OldValue
            {
                get { return oldValue; }
            }
            #endregion
            #region NewValue
            /// <summary>
            /// NewValue can be used to communicate the new Value when applicable.
            /// </summary>
            public object NewValue
            {
                get { return newValue; }
            }
            #endregion
            #region OldImage
            /// <summary>
            /// OldImage is used to store the previous image (or page) when the
            /// Image or page is about to change; it can be inspected by the receiver
            /// of the event before deciding to cancel.
            /// </summary>
            public Image OldImage
            {
                get { return oldImage; }
            }
            #endregion
            #region NewImage
            /// <summary>
            /// NewImage is typically used when the event is used to fire off a new Image
            /// or Page change; the Image or Page can be inspected before deciding to cancel.
            /// </summary>
            public Image NewImage
            {
                get { return newImage; }
            }
            #endregion
            #region CanCancel
            /// <summary>
            /// CanCancel determines if the receiving routine is able to cancel the event.
            /// </summary>
            public bool CanCancel
            {
                get { return canCancel; }
            }
            #endregion
            #region Cancelled
            /// <summary>
            /// Cancelled is returned by the receiving routine after the event is processed.
            /// </summary>
            public bool Cancelled
            {
                get { return cancelled; }
            }
            #endregion
            #region Size
            /// <summary>
            /// Size is the current object size if applicable
            /// </summary>
            public Size Size
            {
                get { return size; }
                internal set { size = value; }
            }
            #endregion
            #region Location
            /// <summary>
            /// Location is the current location of the object if applicable.
            /// </summary>
            public Point Location
            {
                get { return location; }
                internal set { location = value; }
            }
            #endregion
            #region Cancel
            /// <summary>
            /// if CanCancel is true, Cancel can be set to prevent the operation.
            /// </summary>
            public bool Cancel
            {
                get { return cancel; }
                set
                {
                    // Setting Cancel on args built as not cancellable throws an ArgumentException,
                    // so handlers of ImageChanged and ScaleChanged must not set it.
                    if (!canCancel)
                    {
                        throw new ArgumentException(
                         "Property cannot be set for this instance.",
                          "Cancel"
                          );
                    }
                    this.cancel = value;
                    if (value) cancelled = true;
                }
            }
            #endregion
            #endregion

            #region Private Storage
            private bool canCancel = false;
            private bool cancel = false;
            private bool cancelled = false;
            private Image newImage = null;
            private Image oldImage = null;
            private object oldValue = null;
            private object newValue = null;
            #endregion

            #region Internal Methods
            #region OControlEventArgs
            /// <summary>
            /// Constructor.
            /// </summary>
            ///<param name="rect">new control rectangle</param>
            ///<param name="canCancel">allow this operation to be cancelled?</param>
            internal OControlEventArgs(Rectangle rect, bool canCancel)
            {
                this.location = new Point(rect.X,rect.Y);
                this.size = new Size(rect.Width, rect.Height);
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="loc">New location</param>
            /// <param name="size">New size</param>
            /// <param name="canCancel">allow this operation to be cancelled?</param>
            internal OControlEventArgs(Point loc, Size size, bool canCancel = false)
            {
                this.location = new Point(loc.X, loc.Y);
                this.size = new Size(size.Width, size.Height);
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="size">size</param>
            /// <param name="canCancel">allow this operation to be cancelled?</param>
            internal OControlEventArgs(Size size, bool canCancel = false)
            {
                this.size = new Size(size.Width, size.Height);
                this.canCancel = canCancel;
            }

            /// <summary>
            /// new Location
            /// </summary>
            /// <param name="loc"></param>
            /// <param name="canCancel"></param>
            internal OControlEventArgs(Point loc, bool canCancel = false)
            {
                // Only the location is set, so Bounds reports a zero size.
                this.Location = new Point(loc.X, loc.Y);
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="oldImage">image (or page) to be changed</param>
            /// <param name="newImage">new image or page</param>
            /// <param name="canCancel">allow this operation to be cancelled?</param>
            internal OControlEventArgs(Image oldImage, Image newImage, bool canCancel = false)
            {
                this.oldImage = oldImage;
                this.newImage = newImage;
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="oldValue">old value or property change</param>
            /// <param name="newValue">new Value or property change</param>
            /// <param name="canCancel">allow this operation to be cancelled?</param>
            internal OControlEventArgs(double oldValue, double newValue, bool canCancel = false)
            {
                this.oldValue = oldValue;
                this.newValue = newValue;
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="oldValue">old value or property change</param>
            /// <param name="newValue">new Value or property change</param>
            /// <param name="canCancel">allow this operation to be cancelled?</param>
            internal OControlEventArgs(string oldValue, string newValue, bool canCancel = false)
            {
                this.oldValue = oldValue;
                this.newValue = newValue;
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="oldValue">old value or property change</param>
            /// <param name="newValue">new Value or property change</param>
            /// <param name="canCancel">allow this operation to be cancelled?</param>
            internal OControlEventArgs(int oldValue, int newValue, bool canCancel = false)
            {
                this.oldValue = oldValue;
                this.newValue = newValue;
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="oldValue">old image or other object to be changed</param>
            /// <param name="newValue">new Object or image to be introduced</param>
            /// <param name="canCancel">allow this operation to be cancelled?</param>
            internal OControlEventArgs(object oldValue, object newValue, bool canCancel = false)
            {
                this.oldValue = oldValue;
                this.newValue = newValue;
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="didCancel">Was the operation cancelled?</param>
            /// <param name="canCancel">Can the operation be cancelled?</param>
            internal OControlEventArgs(bool canCancel, bool didCancel)
            {
                // This is the only constructor that sets Cancelled directly, without going through
                // Cancel.
                this.cancelled = didCancel;
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor
            /// </summary>
            /// <param name="canCancel">Can the operation be cancelled?</param>
            internal OControlEventArgs(bool canCancel)
            {
                this.canCancel = canCancel;
            }

            /// <summary>
            /// Constructor.
            /// </summary>
            internal OControlEventArgs()
            {
            }
            #endregion
            #endregion
        }
        #endregion

        #region Dispose
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            if (disposing && (paintPic != null)) paintPic.Dispose();
            base.Dispose(disposing);
        }
        #endregion

        #region InitializeComponent
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "CSUCTemplate";
            this.ResumeLayout(false);
        }
        #endregion

        #region Constructor
        //============================================================
        // Constructor
        //============================================================
        public CSUCTemplate()
        {
            // UserPaint with AllPaintingInWmPaint and double buffering lets OnPaint draw the whole
            // surface, so the background is not erased separately first.
            SetStyle(ControlStyles.AllPaintingInWmPaint, true);
            SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
            SetStyle(ControlStyles.ResizeRedraw, true);
            SetStyle(ControlStyles.SupportsTransparentBackColor, true);
            SetStyle(ControlStyles.UserPaint, true);

            UpdateStyles();

            InitializeComponent();

            AutoScroll = true;

            BackColor = Color.Transparent;

            System.Drawing.Graphics dg;
            // DPI is read once at construction; mdpmx and mdpmy convert to pixels per millimetre,
            // so 96 dpi gives about 3.78.
            dg = this.CreateGraphics();

            mdpix = dg.DpiX;
            mdpiy = dg.DpiY;
            mdpmx = mdpix / 25.4f;
            mdpmy = mdpiy / 25.4f;

            dg.Dispose();


        }
        #endregion

        #region Private Variables

        private float mdpix;
        private float mdpiy;
        private float mdpmx;
        private float mdpmy;

        private Rectangle imageRect;

        RectangleF[] cRatios;
        #endregion
        #endregion
    }
}
