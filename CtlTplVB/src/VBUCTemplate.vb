' A scrollable user control that draws an image scaled by a zoom factor and keeps its child
' controls placed over the image as the zoom changes. Setting Image or Scaling raises a
' cancellable Changing event, stores the value, flags a redraw and resets the scroll range through
' CalculateDimensions, then raises the matching Changed event. Painting is lazy: OnPaint calls
' InternalPaint, which rebuilds the off-screen canvas in FullPaint only while mNeedRedraw is set,
' then copies the part under the scroll position to the screen. Before a zoom, ScaleControls
' records each child's bounds as fractions of the drawn image rect, and the next rebuild replays
' them onto the new rect. OControlEventArgs carries the old and new values, images or bounds for
' the events.
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms

<Serializable()> _
Partial Public Class VBUCTemplate
    Inherits UserControl

    ''' <summary>
    ''' Event data for the control's events. Its constructors are Friend, so only code in this
    ''' assembly builds it, and a handler can cancel only when the instance was built with canCancel
    ''' True.
    ''' </summary>
    Public Class OControlEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Fixed at construction and checked by the Cancel setter.
        ''' </summary>
        Private m_CanCancel As Boolean = False
        Private m_Cancel As Boolean = False
        ''' <summary>
        ''' Latches: once Cancel is set True it stays True. The raisers read this flag, not Cancel.
        ''' </summary>
        Private m_Cancelled As Boolean = False
        Private m_Location As Point = New Point
        Private m_Size As Size = New Size
        Private m_NewImage As Image = Nothing
        Private m_OldImage As Image = Nothing
        Private m_OldValue As Object = Nothing
        Private m_NewValue As Object = Nothing

        ''' <summary>
        ''' Built fresh on each read from Location and Size. Both stay at their empty defaults
        ''' unless the size constructor or the Friend setters fill them.
        ''' </summary>
        Public ReadOnly Property Bounds() As Object
            Get
                Return New Rectangle(m_Location, m_Size)
            End Get
        End Property

        ''' <summary>
        ''' Holds a boxed Double, String or Integer, or any object, depending on the constructor
        ''' used. It is Nothing for the size, image and cancel-only constructors.
        ''' </summary>
        Public ReadOnly Property OldValue() As Object
            Get
                Return m_OldValue
            End Get
        End Property

        Public ReadOnly Property NewValue() As Object
            Get
                Return m_NewValue
            End Get
        End Property

        Public ReadOnly Property OldImage() As Image
            Get
                Return m_OldImage
            End Get
        End Property

        Public ReadOnly Property NewImage() As Image
            Get
                Return m_NewImage
            End Get
        End Property

        Public ReadOnly Property CanCancel() As Boolean
            Get
                Return m_CanCancel
            End Get
        End Property

        Public ReadOnly Property Cancelled() As Boolean
            Get
                Return m_Cancelled
            End Get
        End Property

        Public Property Size() As Size
            Get
                Return m_Size
            End Get
            Friend Set(ByVal value As Size)
                m_Size = value
            End Set
        End Property

        Public Property Location() As Point
            Get
                Return m_Location
            End Get
            Friend Set(ByVal value As Point)
                m_Location = value
            End Set
        End Property

        Public Property Cancel() As Boolean
            Get
                Return m_Cancel
            End Get
            Set(ByVal Value As Boolean)
                ' The setter throws instead of ignoring the value, so a handler must check
                ' CanCancel first. The Changed events are raised with canCancel False.
                If Not (m_CanCancel) Then Throw New ArgumentException("Property cannot be set for this instance.", "Cancel")
                m_Cancel = Value
                ' Setting Cancel to True and then to False still leaves Cancelled True, so a
                ' change that one handler cancelled stays cancelled for the raiser.
                If (Value) Then m_Cancelled = True
            End Set
        End Property

        ''' <summary>
        ''' Copies the width and height into a new Size. Location stays at the origin, so Bounds
        ''' starts at (0, 0).
        ''' </summary>
        Friend Sub New(ByVal size As Size, Optional ByVal canCancel As Boolean = False)
            Me.m_Size = New Size(size.Width, size.Height)
            Me.m_CanCancel = canCancel
        End Sub

        Friend Sub New(ByVal oldImage As Image, ByVal newImage As Image, Optional ByVal canCancel As Boolean = False)
            Me.m_OldImage = oldImage
            Me.m_NewImage = newImage
            Me.m_CanCancel = canCancel
        End Sub

        ''' <summary>
        ''' The separate Double, String and Integer overloads box the value into the Object fields.
        ''' The Scaling setter picks the Double one.
        ''' </summary>
        Friend Sub New(ByVal oldValue As Double, ByVal newValue As Double, Optional ByVal canCancel As Boolean = False)
            m_OldValue = oldValue
            m_NewValue = newValue
            m_CanCancel = canCancel
        End Sub

        Friend Sub New(ByVal oldValue As String, ByVal newValue As String, Optional ByVal canCancel As Boolean = False)
            m_OldValue = oldValue
            m_NewValue = newValue
            m_CanCancel = canCancel
        End Sub

        Friend Sub New(ByVal oldValue As Integer, ByVal newValue As Integer, Optional ByVal canCancel As Boolean = False)
            m_OldValue = oldValue
            m_NewValue = newValue
            m_CanCancel = canCancel
        End Sub

        Friend Sub New(ByVal oldValue As Object, ByVal newValue As Object, Optional ByVal canCancel As Boolean = False)
            m_OldValue = oldValue
            m_NewValue = newValue
            m_CanCancel = canCancel
        End Sub

        ''' <summary>
        ''' Builds args that already report Cancelled, without any handler setting Cancel.
        ''' </summary>
        Friend Sub New(ByVal canCancel As Boolean, ByVal didCancel As Boolean)
            m_Cancelled = didCancel
            m_CanCancel = canCancel
        End Sub

        Friend Sub New(ByVal canCancel As Boolean)
            m_CanCancel = canCancel
        End Sub

        Friend Sub New()

        End Sub

    End Class

    ''' <summary>
    ''' Each Changing event is raised with cancellable args before the change is stored. Each
    ''' Changed event gets fresh, non-cancellable args after the change.
    ''' </summary>
    Public Event ImageChanging(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event ImageChanged(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event CanvasRedrawn(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event ScaleChanging(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event ScaleChanged(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event SelectionChanging(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event SelectionChanged(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event MoveBegin(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event MoveEnd(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event SizeBegin(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event SizeEnd(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event DrawBegin(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event DrawEnd(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event EditBegin(ByVal sender As Object, ByVal e As OControlEventArgs)
    Public Event EditEnd(ByVal sender As Object, ByVal e As OControlEventArgs)

    ''' <summary>
    ''' Screen resolution in dots per inch, read once in the constructor.
    ''' </summary>
    Private mdpix As Single
    Private mdpiy As Single

    ''' <summary>
    ''' The same resolution in dots per millimetre, found by dividing dots per inch by 25.4. For
    ''' example, 96 dpi gives about 3.78.
    ''' </summary>
    Private mdpmx As Single
    Private mdpmy As Single

    ''' <summary>
    ''' Written only through SetLastScale.
    ''' </summary>
    Private mLastScale As Single = 1.0F

    ''' <summary>
    ''' Off-screen canvas that FullPaint rebuilds and OnPaint copies to the screen. The control owns
    ''' it and disposes the old one on each rebuild.
    ''' </summary>
    Private mPaintPic As Image = Nothing
    ''' <summary>
    ''' Decides whether the next InternalPaint rebuilds mPaintPic. Anything that changes size, image
    ''' or zoom sets it.
    ''' </summary>
    Private mNeedRedraw As Boolean = True

    Private m_Preview As Image
    ''' <summary>
    ''' Where the scaled image sits inside mPaintPic, in canvas coordinates.
    ''' </summary>
    Private m_ImageRect As Rectangle

    Private m_Image As Image
    ''' <summary>
    ''' Set to the scaled image size by each CalculateDimensions, which overwrites any value the
    ''' setter stored.
    ''' </summary>
    Private m_MaxScrollX As Integer = 0
    Private m_MaxScrollY As Integer = 0
    ''' <summary>
    ''' Zoom factor, kept between 0.2 and 10 by the Scaling setter.
    ''' </summary>
    Private m_Scaling As Double = 1.0
    ''' <summary>
    ''' Guards OnPaint against re-entry while it draws.
    ''' </summary>
    Private Painting As Boolean = False

    ' The child controls' places and sizes as fractions of m_ImageRect, recorded before a zoom.
    Private mRatios As RectangleF()
    ''' <summary>
    ''' Set when a record is taken against a usable image rect, and cleared after one replay.
    ''' </summary>
    Private mNeedScale As Boolean = False
    Private mInScale As Boolean = False

    <Browsable(False)> _
    Public ReadOnly Property ImageBounds() As Rectangle
        Get
            Return m_ImageRect
        End Get
    End Property

    <Category("Appearance")> _
    <Description("The scale factor for the image and all the controls.")> _
    <Browsable(True)> _
    Public Property Scaling() As Double
        Get
            Return m_Scaling
        End Get
        Set(ByVal value As Double)

            ' Out-of-range values are clamped, not rejected: 0.1 becomes 0.2 and 25 becomes 10.
            Dim oldScale As Double = m_Scaling

            If value < 0.2 Then value = 0.2
            If value > 10 Then value = 10

            ' Rounding to four places makes 1.00004 equal 1.0 in the check below, so tiny changes
            ' cause no rescale.
            value = Math.Round(value, 4)
            ' Handlers see the clamped, rounded value as NewValue.
            Dim ev As New OControlEventArgs(oldScale, value, True)
            RaiseEvent ScaleChanging(Me, ev)
            If ev.Cancelled Then
                Return
            End If

            ' This check comes after ScaleChanging, so handlers are told even when the value ends
            ' up unchanged.
            If value = m_Scaling Then Return

            ' Child bounds are recorded against the old m_ImageRect before m_Scaling changes. The
            ' next rebuild computes the new rect in FullPaint, and ScaleControls replays the
            ' bounds onto it.
            ScaleControls(True)
            m_Scaling = value
            mNeedRedraw = True
            ' Sets the scroll range for the new zoom. Invalidate then leads to OnPaint, which
            ' rebuilds the canvas because mNeedRedraw is set.
            CalculateDimensions()
            Invalidate()

            ' Because these are new, non-cancellable args, a ScaleChanged handler that sets Cancel
            ' gets an ArgumentException.
            ev = New OControlEventArgs(oldScale, value, False)
            RaiseEvent ScaleChanged(Me, ev)

        End Set
    End Property

    <Category("Behavior")> _
    <Description("The image to be loaded (or saved) in the background")> _
    <Browsable(True)> _
    Public Property Image() As Image
        Get
            Return m_Image
        End Get
        Set(ByVal value As Image)
            Dim e As OControlEventArgs
            Dim oldImage As Image = m_Image
            ' The scroll position is read before the change and reapplied after CalculateDimensions
            ' has reset the scroll range. It reads negative and is set positive.
            Dim scroll As Point = AutoScrollPosition

            ' A cancel here returns before anything changes, leaving both the image and the scroll
            ' position as they were.
            e = New OControlEventArgs(oldImage, value, True)
            RaiseEvent ImageChanging(Me, e)
            If e.Cancelled Then
                Return
            End If

            ' The setter stores the caller's image reference as given.
            m_Image = value
            Threading.Thread.Sleep(0)
            mNeedRedraw = True
            CalculateDimensions()
            Invalidate()

            e = New OControlEventArgs(oldImage, value, False)
            AutoScrollPosition = New Point(-scroll.X, -scroll.Y)
            ' ImageChanged comes after the scroll position is restored, so handlers see the
            ' restored view.
            RaiseEvent ImageChanged(Me, e)

        End Set
    End Property

    ''' <summary>
    ''' A blank or nonexistent path falls back to an open-file dialog, and closing it without a
    ''' choice leaves the image unchanged. The file loads as a new Bitmap through the Image setter,
    ''' so the changing and changed events fire and a handler can cancel the load.
    ''' </summary>
    <Description("Load an image file and redraw the control.")> _
    Public Sub LoadFile(Optional ByVal fileName As String = "")
        Dim Dialog As OpenFileDialog

        If fileName <> "" Then
            If Not IO.File.Exists(fileName) Then fileName = ""
        End If

        If fileName = "" Then
            Dialog = New OpenFileDialog()
            Using Dialog
                Dialog.ShowDialog()

                If Dialog.FileName = "" Then
                    Return
                End If

                fileName = Dialog.FileName
            End Using

        End If

        ' Checked again because a path picked in the dialog has not been tested yet.
        If IO.File.Exists(fileName) Then
            Image = New Bitmap(fileName)
        End If

    End Sub

    ''' <summary>
    ''' The getter never reports less than the client width, so a narrow image still gives a range
    ''' that covers the visible area.
    ''' </summary>
    <Description("Maximum Horizontal Scroll Value in Pixels.")> _
    <Browsable(True)> _
    <Category("Design")> _
    Public Property MaxScrollX() As Integer

        Get
            If (m_MaxScrollX < Me.ClientSize.Width) Then
                Return Me.ClientSize.Width
            Else
                Return m_MaxScrollX
            End If
        End Get
        Set(ByVal value As Integer)
            m_MaxScrollX = value
            mNeedRedraw = True
            CalculateDimensions()
            Invalidate()
        End Set

    End Property

    ''' <summary>
    ''' Mirrors MaxScrollX for height: the getter reports at least the client height.
    ''' </summary>
    <Description("Maximum Vertical Scroll Value in Pixels.")> _
    <Browsable(True)> _
    <Category("Design")> _
    Public Property MaxScrollY() As Integer

        Get
            If (m_MaxScrollY < Me.ClientSize.Height) Then
                Return Me.ClientSize.Height
            Else
                Return m_MaxScrollY
            End If
        End Get
        Set(ByVal value As Integer)
            m_MaxScrollY = value
            mNeedRedraw = True
            CalculateDimensions()
            Invalidate()
        End Set

    End Property

    ''' <summary>
    ''' Adds AutoScrollPosition, which is zero or negative, to move canvas coordinates to screen
    ''' ones. For example, a subject at left 100 with the view scrolled 40 to the right gives left
    ''' 60. With no subject it returns the client size at the scroll offset. The subject is
    ''' late-bound, so any object with Left, Top, Width and Height members works.
    ''' </summary>
    Public Function ScrollTranslate(Optional ByVal subject As Object = Nothing) As Rectangle

        Dim left, top, width, height As Integer

        If subject Is Nothing Then
            left = AutoScrollPosition.X
            top = AutoScrollPosition.Y
            width = Me.ClientSize.Width
            height = Me.ClientSize.Height
        Else
            left = AutoScrollPosition.X + subject.Left
            top = AutoScrollPosition.Y + subject.Top
            width = subject.Width
            height = subject.Height
        End If

        Return New Rectangle(left, top, width, height)

    End Function

    ''' <summary>
    ''' With no image, the scroll bars and scroll range are cleared. Otherwise the scaled image size
    ''' decides which bars show and sets the scroll range; for example, an 800x600 image at 1.5
    ''' gives 1200x900.
    ''' </summary>
    Public Sub CalculateDimensions()

        Dim w As Integer = 0
        Dim h As Integer = 0

        Me.SuspendLayout()

        If m_Image Is Nothing Then
            Me.AutoScrollMinSize = Size.Empty
            Me.HScroll = False
            Me.VScroll = False
            Me.AutoScroll = False
            Me.ResumeLayout()
            Return
        End If

        ' CType to Integer rounds to the nearest value, with halves going to even: 333 * 1.5 =
        ' 499.5 gives 500.
        w = CType(m_Image.Width * m_Scaling, Integer)
        h = CType(m_Image.Height * m_Scaling, Integer)

        If h > Me.ClientSize.Height Then
            Me.VScroll = True
        Else
            Me.VScroll = False
        End If

        If w > Me.ClientSize.Width Then
            Me.HScroll = True
        Else
            Me.HScroll = False
        End If

        Me.ResumeLayout()

        Me.AutoScroll = False
        Me.AutoScroll = True

        ' Each side keeps its scaled size even where it fits the client area now, so the scroll
        ' range still holds after a resize. The MaxScrollX and MaxScrollY getters report at least
        ' the client size.
        Me.AutoScrollMinSize = New Size(w, h)

        m_MaxScrollX = w
        m_MaxScrollY = h

    End Sub

    Public Overloads Function BoundDistance(ByVal left As Integer, ByVal top As Integer, ByVal rc As Rectangle) As Size
        Return BoundDistance(New Point(left, top), rc)
    End Function

    ''' <summary>
    ''' Gives the distance on each axis from the point to the nearest edge of rc, or zero on an axis
    ''' where the point lies within. The left and top edges give zero through the first branch. For
    ''' example, pt (5, 50) with rc (10, 10, 100, 100) gives x = 5, y = 0.
    ''' </summary>
    Public Overloads Function BoundDistance(ByVal pt As Point, ByVal rc As Rectangle) As Size
        Dim x As Integer
        Dim y As Integer

        If (pt.X <= rc.Left) Then
            x = rc.Left - pt.X
        ElseIf (pt.X > rc.Right) Then
            x = pt.X - rc.Right
        End If

        If (pt.Y <= rc.Top) Then
            y = rc.Top - pt.Y
        ElseIf (pt.Y > rc.Bottom) Then
            y = pt.Y - rc.Bottom
        End If

        Return New Size(x, y)
    End Function

    Protected Sub SetLastScale(ByVal value As Single)
        mLastScale = value
    End Sub

    ''' <summary>
    ''' With Record, each child control's place and size is stored as fractions of m_ImageRect;
    ''' without it, a pending record is applied once to the current m_ImageRect.
    ''' </summary>
    Protected Sub ScaleControls(Optional ByVal Record As Boolean = False)
        ' Runs in two phases: the Scaling setter records before the zoom, and InternalPaint
        ' replays after FullPaint has set the new rect.
        Dim i As Integer = 0
        Dim l, t, w, h As Single

        ' This stops re-entry when SetBounds on a child raises layout events that come back here.
        If mInScale Then Return
        mInScale = True

        If Record Then
            ' One slot per child, in the order of Controls, which the replay walks again.
            mRatios = New RectangleF(Controls.Count - 1) {}
            For Each c As Control In Controls
                ' The scroll values turn the child's on-screen position into one on the canvas.
                l = CSng(c.Left + HorizontalScroll.Value - m_ImageRect.Left) / m_ImageRect.Width
                t = CSng(c.Top + VerticalScroll.Value - m_ImageRect.Top) / m_ImageRect.Height
                w = CSng(c.Width) / m_ImageRect.Width
                h = CSng(c.Height) / m_ImageRect.Height
                mRatios(i) = New RectangleF(l, t, w, h)
                i += 1
            Next
            ' Before the first full paint m_ImageRect is empty and the ratios are not fractions, so
            ' the children stay where they are.
            mNeedScale = m_ImageRect.Width > 0 AndAlso m_ImageRect.Height > 0
        ElseIf mNeedScale Then
            ' Slot i is applied to the i-th child in the current Controls order.
            For Each c As Control In Controls
                ' This inverts the record: fraction times the new rect, plus its origin, minus the
                ' scroll. For example, a left ratio of 0.25 on a rect at 50 that is 400 wide, with
                ' scroll 0, gives 150.
                l = m_ImageRect.Left + m_ImageRect.Width * mRatios(i).Left - HorizontalScroll.Value
                t = m_ImageRect.Top + m_ImageRect.Height * mRatios(i).Top - VerticalScroll.Value
                w = m_ImageRect.Width * mRatios(i).Width
                h = m_ImageRect.Height * mRatios(i).Height

                c.SuspendLayout()
                ' CType rounds the Single bounds to the nearest integer.
                c.SetBounds(CType(l, Integer), CType(t, Integer), CType(w, Integer), CType(h, Integer))
                c.ResumeLayout()
                c.Invalidate()
                i += 1
            Next
            ' Each record is applied once, so a child added later is not matched to an old slot.
            mNeedScale = False
        End If

        mInScale = False
    End Sub


    Private Sub Control_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
    End Sub

    Private Sub Control_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    End Sub

    Private Sub Control_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
    End Sub

    Private Sub Control_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
    End Sub

    Private Sub Control_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
    End Sub

    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
    End Sub

    ''' <summary>
    ''' Clamps the control to its parent's client area and flags a rebuild, because the canvas is at
    ''' least the client size and must be redrawn for the new size.
    ''' </summary>
    Private Sub Control_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If (Me.Parent Is Nothing) Then Return

        Me.SuspendLayout()
        If (Me.Width > Me.Parent.ClientSize.Width) Then Me.Width = Me.Parent.ClientSize.Width
        If (Me.Height > Me.Parent.ClientSize.Height) Then Me.Height = Me.Parent.ClientSize.Height

        mNeedRedraw = True


        Me.ResumeLayout()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Flags the rebuild before the base Refresh repaints, so the canvas is redrawn from the image
    ''' and not reused.
    ''' </summary>
    Public Overrides Sub Refresh()
        mNeedRedraw = True
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' Without FullRefresh, this rebuilds only if a redraw is already pending. It updates the
    ''' canvas and child bounds but does not paint to the screen.
    ''' </summary>
    Public Sub RefreshPreview(Optional ByVal FullRefresh As Boolean = False)
        If (FullRefresh) Then mNeedRedraw = True
        InternalPaint(Nothing)
    End Sub

    ''' <summary>
    ''' Rebuilds mPaintPic: the image scaled by m_Scaling and centred on a canvas at least the
    ''' client size, filled with BackColor. With no image, a white page of the client's size
    ''' becomes the image.
    ''' </summary>
    Protected Sub FullPaint()
        Dim w, h, canvasW, canvasH As Integer

        If m_Image Is Nothing Then
            ' The blank page is stored in m_Image. Later reads of Image return it, and
            ' CalculateDimensions then treats the control as having an image.
            m_Image = New Bitmap(ClientRectangle.Width, ClientRectangle.Height, Imaging.PixelFormat.Format32bppArgb)
            Using g As Graphics = Graphics.FromImage(m_Image)
                g.Clear(Color.White)
            End Using
        End If

        w = CType(m_Image.Width * m_Scaling, Integer)
        h = CType(m_Image.Height * m_Scaling, Integer)
        ' The canvas is at least the client size, so a small image is centred with BackColor
        ' around it. For example, an image 600 wide in a 1000-wide client gets left 200, while a
        ' larger image fills the canvas at left 0.
        canvasW = Math.Max(w, ClientRectangle.Width)
        canvasH = Math.Max(h, ClientRectangle.Height)

        If mPaintPic IsNot Nothing Then mPaintPic.Dispose()
        mPaintPic = New Bitmap(canvasW, canvasH, Imaging.PixelFormat.Format32bppArgb)
        ' m_ImageRect is only set here, so ImageBounds and ScaleControls see the last full paint.
        m_ImageRect = New Rectangle(canvasW \ 2 - w \ 2, canvasH \ 2 - h \ 2, w, h)

        Using g As Graphics = Graphics.FromImage(mPaintPic), backBrush As New SolidBrush(BackColor)
            g.FillRectangle(backBrush, 0, 0, canvasW, canvasH)
            g.DrawImage(m_Image, m_ImageRect)
        End Using
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Painting = True Then
            Return
        End If

        Painting = True
        ' Rebuilds the canvas first if needed, so mPaintPic exists before the copy below.
        InternalPaint(e.Graphics)

        ' Copies the client-sized window of the canvas that starts at the scroll position, pixel
        ' for pixel. Scrolling only moves this source rect and needs no rebuild.
        e.Graphics.DrawImage(mPaintPic, New Rectangle(0, 0, Me.ClientRectangle.Width, Me.ClientRectangle.Height), _
                             New Rectangle(Me.HorizontalScroll.Value, _
                                           Me.VerticalScroll.Value, _
                                           Me.ClientRectangle.Width, _
                                           Me.ClientRectangle.Height), GraphicsUnit.Pixel)
        Painting = False
    End Sub

    Protected Sub InternalPaint(Optional ByVal g As Graphics = Nothing, Optional ByVal forPreview As Boolean = False)

        If (mNeedRedraw) Then
            FullPaint()
            ' Runs right after FullPaint, so a pending record is applied to the freshly computed
            ' m_ImageRect.
            ScaleControls()
            ' Raised only when the canvas was actually rebuilt.
            RaiseEvent CanvasRedrawn(Me, New OControlEventArgs(False))
            mNeedRedraw = False
        End If

    End Sub


    Public Sub New()

        MyBase.New()

        ' With UserPaint and double buffering, OnPaint draws the whole client itself, and
        ' ResizeRedraw repaints on every resize.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or _
                 ControlStyles.OptimizedDoubleBuffer Or _
                 ControlStyles.ResizeRedraw Or _
                 ControlStyles.UserPaint Or _
                 ControlStyles.SupportsTransparentBackColor, True)
        UpdateStyles()

        InitializeComponent()

        Me.AutoScroll = True
        Me.BackColor = Color.Transparent

        ' A temporary Graphics reads the screen DPI once and is disposed right away.
        With CreateGraphics()
            mdpix = .DpiX
            mdpiy = .DpiY

            mdpmx = CType(mdpix / 25.4, Single)
            mdpmy = CType(mdpiy / 25.4, Single)
            .Dispose()
        End With

    End Sub

End Class
