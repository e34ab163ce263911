/*
 * Lets the user drag a rectangle over a supplied image shown full screen, then move it, stretch it
 * by some handles, and copy the screen under it to the clipboard. SelectRegion stores the image
 * and opens the form modally, and the Load handler showScreen sets up the pen, the drawing surface
 * and the selection state. The mouse handlers share three flags: isMouseDown, isCaptureOK (a
 * rectangle is finished) and isInControlRec (the press hit a handle). Each redraw clones
 * eventImage, draws the dashed rectangle on the clone and paints it onto the form, so the source
 * image never collects old marks.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;

public partial class ScreenCaptureForm : Form
{
    /// <summary>
    /// Form surface created once in showScreen; every live redraw paints through it.
    /// </summary>
    Graphics eventg;
    Pen pen;
    bool isMouseDown;
    /// <summary>
    /// Unmarked source image; each redraw works on a clone of it.
    /// </summary>
    Image eventImage;
    /// <summary>
    /// Current selection in client coordinates; a new empty Rectangle means nothing is selected.
    /// </summary>
    Rectangle showrec;
    /// <summary>
    /// False while the first rectangle is being drawn, true after a left release, so later drags
    /// move or resize it instead.
    /// </summary>
    bool isCaptureOK;
    struct SelectionState
    {
        public int X;
        public int Y;
        public int Width;
        public int Height;
        public Rectangle[] Handles;

        /// <summary>
        /// Overwrites every field and allocates a new Handles array of len empty rectangles.
        /// </summary>
        public void Initialize(int _x, int _y, int _width, int _height, int len)
        {
            X = _x;
            Y = _y;
            Width = _width;
            Height = _height;
            Handles = new Rectangle[len];
        }
    }
    enum ResizeHandle
    {
        Left=0,
        LeftTop=1,
        LeftBottom=2,
        Right=3,
        RightTop=4,
        RightBottom=5,
        Top=6,
        Bottom=7
    }
    /// <summary>
    /// Fixed corner of a fresh drag; createInRect measures the rectangle from it.
    /// </summary>
    Point mouseDownPoint;
    Boolean isInControlRec;
    Rectangle[] controlPoints;

    /// <summary>
    /// One-based index of the handle hit on mouse down; if several contain the point, the highest
    /// index wins.
    /// </summary>
    int cloc;
    /// <summary>
    /// Previous pointer position; a move drag adds e.X - px and e.Y - py to the selection, then
    /// stores the new position.
    /// </summary>
    int px;
    int py;

    public ScreenCaptureForm()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Returns OK only after a double-click copy; closing by Escape or right-click gives Cancel.
    /// </summary>
    public DialogResult SelectRegion(Image image)
    {
        eventImage = image;
        ShowDialog();
        return DialogResult;
    }

    /// <summary>
    /// Changes showrec for the handle, draws it on bgimage and paints it, then disposes bgimage, so
    /// callers pass a throwaway clone.
    /// </summary>
    private void graphicscreateInAControlPointRec(Image bgimage, int x, int y, ResizeHandle loc)
    {
        Graphics g = Graphics.FromImage(bgimage);
        ResizeHandle _loc;
        _loc = loc;
        switch (_loc)
        {
            case ResizeHandle.Left: break;
            case ResizeHandle.LeftTop: showrec.Y = y; break;
            case ResizeHandle.LeftBottom: break;
            case ResizeHandle.Right:
                // Pointer left of the left edge: that edge moves to x and width grows by px - x;
                // otherwise the right edge follows x, e.g. X=100, x=160 gives width 60.
                if (x < showrec.X)
                {
                    showrec.Size = new Size(px - x + showrec.Width, showrec.Height);
                    showrec.X = x;
                    px = x;
                }
                else
                {
                    showrec.Size = new Size(x - showrec.X, showrec.Height);
                }
                break;
            case ResizeHandle.RightBottom:
               // Example: X=100, Y=50, pointer (180,90) gives an 80x40 rectangle.
               showrec.Size = new Size(x - showrec.X, y - showrec.Y);
               break;
            case ResizeHandle.RightTop:
               // Width follows x; height grows by how far y lies above controlPoints[5].Y.
               showrec.Size = new Size(x - showrec.X, showrec.Height + controlPoints[5].Y - y);
                break;
            case ResizeHandle.Top: break;
            case ResizeHandle.Bottom: break;
        }
        DrawShow(g);
        eventg.DrawImage(bgimage, 0, 0);
        g.Dispose();
        bgimage.Dispose();

    }
    /// <summary>
    /// Draws the rubber band on bgimage and returns it; the caller paints and disposes it.
    /// </summary>
    private Image createNewMouseInControl(Image bgimage, int x, int y)
    {
        Graphics g = Graphics.FromImage(bgimage);
        createInRect(g, x, y);
        g.Dispose();
        return bgimage;
    }
    /// <summary>
    /// Puts the top-left corner at the smaller coordinate of each axis so width and height stay
    /// positive: press (100,100), pointer (60,130) gives X=60, Y=100, 40x30.
    /// </summary>
    private void createInRect(Graphics g, int x, int y)
    {
        int w = 0, h = 0;
        if (y < mouseDownPoint.Y)
        {
            showrec.Y = y;
            h = mouseDownPoint.Y - y;
        }
        else
        {
            showrec.Y = mouseDownPoint.Y;
            h = y - mouseDownPoint.Y;
        }
        if (x < mouseDownPoint.X)
        {
            showrec.X = x;
            w = mouseDownPoint.X - x;
        }
        else
        {
            showrec.X = mouseDownPoint.X;
            w = x - mouseDownPoint.X;
        }
        showrec.Size = new Size(w, h);
        DrawShow(g);
    }
    private void DrawShow(Graphics g)
    {
        g.DrawRectangle(pen, showrec);
    }
    /// <summary>
    /// The Load handler; all selection state is reset here before any mouse event arrives.
    /// </summary>
    private void showScreen(object sender, EventArgs e)
    {
        WindowState = FormWindowState.Maximized;
        eventg = CreateGraphics();
        pen = new Pen(Brushes.Black);
        pen.DashStyle = DashStyle.DashDot;
        this.BackgroundImage = eventImage;
        isMouseDown = false;
        showrec = new Rectangle();
        isCaptureOK = false;
        isInControlRec = false;
        controlPoints = new Rectangle[8];
        for (int i = 0; i < controlPoints.Length; i++)
        {
            controlPoints[i].Size = new Size(4, 4);
        }
        this.Cursor = Cursors.Cross;
    }
    private void CutScreenByDoubleClick(object sender, EventArgs e)
    {
        MouseEventArgs me = e as MouseEventArgs;
        // The cast yields null for non-mouse arguments, and then nothing happens.
        if (me != null && me.Button == System.Windows.Forms.MouseButtons.Left && showrec.Contains(me.X, me.Y))
        {
            Image bmp = new Bitmap(showrec.Width, showrec.Height);
            Graphics g = Graphics.FromImage(bmp);
            // Starts one pixel inside the corner where the dashed border is drawn; the copy has
            // the selection's size.
            g.CopyFromScreen(showrec.X + 1, showrec.Y + 1, 0, 0, showrec.Size);
            Clipboard.SetImage(bmp);
            DialogResult = DialogResult.OK;
            Close();
        }
    }
    private void frmPub_ScreenBody_MouseDown(object sender, MouseEventArgs e)
    {
        if (e.Button == System.Windows.Forms.MouseButtons.Left)
        {
            isMouseDown = true;

            // A press outside the selection repaints the clean image and discards it.
            if (showrec.Contains(e.X, e.Y) == false)
            {
                CreateGraphics().DrawImage(eventImage, 0, 0);
                isCaptureOK = false;
                showrec = new Rectangle();
            }
            // With no finished selection the press starts a new one; otherwise it records where a
            // move drag begins.
            if (!isCaptureOK)
            {
                showrec.X = e.X;
                showrec.Y = e.Y;
                mouseDownPoint = new Point(e.X, e.Y);
            }
            else
            {
                px = e.X;
                py = e.Y;
            }
            for (int i = 0; i < controlPoints.Length; i++)
            {
                if (controlPoints[i].Contains(e.X, e.Y) == true)
                {
                    isInControlRec = true;
                    cloc = i + 1;
                }
            }
        }
        if (e.Button == System.Windows.Forms.MouseButtons.Right)
        {
            // Right-click closes the form when nothing is selected, otherwise only clears the
            // selection.
            if (!isCaptureOK)
            {
                Close();
            }
            else
            {
                CreateGraphics().DrawImage(eventImage, 0, 0);
                isCaptureOK = false;
                showrec = new Rectangle();
                this.Cursor = Cursors.Cross;
            }
        }
    }

    private void frmPub_ScreenBody_MouseUp(object sender, MouseEventArgs e)
    {
        if (e.Button == System.Windows.Forms.MouseButtons.Left)
        {
            isMouseDown = false;
            // Any left release, even a click with no movement, marks the selection as finished.
            isCaptureOK = true;
            isInControlRec = false;
        }
        else
        {
            return;
        }

    }
    /// <summary>
    /// Draws MouseMoveRec and the selection on the clone, shows it, then disposes the clone.
    /// </summary>
    private void createMouseMove(Image MouseMoveImage, Rectangle MouseMoveRec)
    {
        Graphics g = Graphics.FromImage(MouseMoveImage);
        g.DrawRectangle(pen, MouseMoveRec.X, MouseMoveRec.Y, MouseMoveRec.Width, MouseMoveRec.Height);
        DrawShow(g);
        eventg.DrawImage(MouseMoveImage, 0, 0);
        g.Dispose();
        MouseMoveImage.Dispose();
    }
    private void frmPub_ScreenBody_MouseMove(object sender, MouseEventArgs e)
    {
        try
        {
            if (!isCaptureOK)
            {
                if (isMouseDown)
                {
                    Image bmp = createNewMouseInControl((Image) eventImage.Clone(), e.X, e.Y);
                    eventg.DrawImage(bmp, 0, 0);
                    bmp.Dispose();
                }
            }
            else
            {
                // Moving happens only while the pointer stays inside the selection and the press
                // did not hit a handle.
                if (showrec.Contains(e.X, e.Y))
                {
                    if (isMouseDown && !isInControlRec)
                    {
                        showrec.X = showrec.X + e.X - px;
                        showrec.Y = showrec.Y + e.Y - py;
                        px = e.X;
                        py = e.Y;
                        createMouseMove((Image)eventImage.Clone(), showrec);
                    }
                    if (!isMouseDown)
                    {
                        this.Cursor = Cursors.NoMove2D;
                    }

                }
                else
                {
                    this.Cursor = Cursors.Cross;
                }
                // Of the handle indexes only 6, 7 and 8 resize, mapped to RightTop, Right and
                // RightBottom.
                if (isInControlRec && isMouseDown)
                {
                    switch (cloc)
                    {
                        case 1: break;
                        case 2: break;
                        case 3: break;
                        case 4: break;
                        case 5: break;
                        case 6: graphicscreateInAControlPointRec((Image)eventImage.Clone(),e.X,e.Y, ResizeHandle.RightTop); break;
                        case 7: graphicscreateInAControlPointRec((Image)eventImage.Clone(),e.X,e.Y, ResizeHandle.Right); ; break;
                        case 8: graphicscreateInAControlPointRec((Image)eventImage.Clone(), e.X, e.Y, ResizeHandle.RightBottom); ; break;
                    }
                }
            }
        }
        catch (Exception) { }
    }
    private void frmPub_ScreenBody_KeyDown(object sender, KeyEventArgs e)
    {

        if (e.KeyCode == Keys.Escape)
        {
            Close();
        }
    }

}
