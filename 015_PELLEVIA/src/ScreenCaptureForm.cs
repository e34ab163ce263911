/*
 * Full-screen selection over a captured image. The form shows the image as its background, and the
 * user drags out a dashed rectangle, drags inside it to move it, or drags one of three handles on
 * its right edge to resize it. Each redraw paints a fresh clone of srcImage with the rectangle
 * onto the form through the Graphics created at load, which erases the previous outline without
 * touching the source. The mouse handlers share rect, the anchor and last mouse positions and the
 * bDraw, bShowRect and bFourSquare flags: MouseDown begins, MouseMove updates and MouseUp freezes
 * the selection. A left double-click inside copies that screen area to the clipboard and closes
 * with OK; right-click clears the selection or closes, and Escape closes.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.ComponentModel;

public class ScreenCaptureForm : Form {
    public ScreenCaptureForm() {
        InitializeComponent();
    }

    /// <summary>
    /// Drawing surface for the form, created once in Load and used by every redraw.
    /// </summary>
    Graphics g;
    Pen pen;
    /// <summary>
    /// True while the left button is held down.
    /// </summary>
    bool bDraw;
    Image srcImage;
    Rectangle rect;
    /// <summary>
    /// True once MouseUp has finished a selection; moving and resizing happen only in this state.
    /// </summary>
    bool bShowRect;
    /// <summary>
    /// Anchor corner for a new selection; DrawRectangle measures from it.
    /// </summary>
    Point startPoint;
    struct SelectionInfo {
        public int X;
        public int Y;
        public int Width;
        public int Height;
        public Rectangle[] Handles;

        public void Initialize(int x, int y, int width, int height, int count) {
            X = x;
            Y = y;
            Width = width;
            Height = height;
            Handles = new Rectangle[count];
        }
    }

    /// <summary>
    /// Set when MouseDown lands on a handle; MouseUp clears it.
    /// </summary>
    bool bFourSquare;
    /// <summary>
    /// Eight 4-by-4 handle rectangles; _drawRect positions and paints indexes 5 to 7.
    /// </summary>
    Rectangle[] fourSquare;
    /// <summary>
    /// One-based: the handle at index i is stored as i + 1.
    /// </summary>
    int FindSquare;
    /// <summary>
    /// Previous mouse position, used to turn moves into deltas.
    /// </summary>
    int lastMouseX;
    int lastMouseY;

    //鼠标移动类型
    enum ResizeHandle {
        Left,
        LeftTop,
        LeftBottom,
        Right,
        RightTop,
        RightBottom,
        Top,
        Bottom,
    }

    /// <summary>
    /// The image must be set before the form loads, because Load makes it the background and every
    /// redraw clones it.
    /// </summary>
    public DialogResult ShowCapture(Image image) {
        srcImage = image;
        this.ShowDialog();
        return this.DialogResult;
    }

    private void frmPub_ScreenBody_Load(object sender, EventArgs e) {
        this.WindowState = FormWindowState.Maximized;
        g = this.CreateGraphics();
        pen = new Pen(Brushes.Black);
        pen.DashStyle = DashStyle.DashDot;
        this.BackgroundImage = srcImage;
        bDraw = false;
        rect = new Rectangle();
        bShowRect = false;
        bFourSquare = false;
        this.fourSquare = new Rectangle[8];
        for (int i = 0; i < fourSquare.Length; i++) {
            fourSquare[i].Size = new Size(4, 4);
        }
        this.Cursor = Cursors.Cross;
    }

    /// <summary>
    /// Normalises the rectangle so width and height are never negative, whichever way the mouse
    /// moved; for example, start (100, 80) and mouse (40, 120) give X 40, width 60, Y 80, height
    /// 40.
    /// </summary>
    void DrawRectangle(Graphics g, int x, int y) {
        int DrawWidth = 0, DrawHeight = 0;
        if (y < startPoint.Y) {
            rect.Y = y;
            DrawHeight = startPoint.Y - y;
        } else {
            rect.Y = startPoint.Y;
            DrawHeight = y - startPoint.Y;
        }
        if (x < startPoint.X) {
            rect.X = x;
            DrawWidth = startPoint.X - x;
        } else {
            rect.X = startPoint.X;
            DrawWidth = x - startPoint.X;
        }

        rect.Size = new Size(DrawWidth, DrawHeight);
        _drawRect(g);
    }

    void _drawRect(Graphics g) {
        g.DrawRectangle(pen, rect);
        // Handle slots 5, 6 and 7 (FindSquare 6, 7 and 8) sit on the right edge: top, middle, bottom.
        fourSquare[5].Location = new Point(rect.Right - 4, rect.Y);
        // The middle handle is centred by taking half the height minus half the 4-pixel handle;
        // for rect (40, 80, 60, 40) the three handles land at (96, 80), (96, 98) and (96, 116).
        fourSquare[6].Location = new Point(rect.Right - 4, rect.Y + rect.Height / 2 - 2);
        fourSquare[7].Location = new Point(rect.Right - 4, rect.Bottom - 4);
        for (int i = 5; i < fourSquare.Length; i++) {
            g.FillRectangle(Brushes.Black, fourSquare[i]);
        }
    }

    /// <summary>
    /// Besides drawing on img, this also updates rect through DrawRectangle.
    /// </summary>
    Image drawOnImage(Image img, int x, int y) {
        Graphics g = Graphics.FromImage(img);
        DrawRectangle(g, x, y);
        g.Dispose();
        return img;
    }

    private void frmPub_ScreenBody_DoubleClick(object sender, EventArgs e) {
        // An empty rectangle contains no point, so a double-click before any selection does
        // nothing.
        if (((MouseEventArgs)e).Button == MouseButtons.Left && rect.Contains(((MouseEventArgs)e).X, ((MouseEventArgs)e).Y)) {
            Image img = new Bitmap(rect.Width, rect.Height);
            Graphics g = Graphics.FromImage(img);
            // Copies from the live screen rather than srcImage, relying on the maximised
            // borderless form's client origin matching the screen origin.
            g.CopyFromScreen(rect.X + 1, rect.Y + 1, 0, 0, rect.Size);
            Clipboard.SetImage(img);
            this.DialogResult = DialogResult.OK;
            this.Close();
        }
    }

    private void frmPub_ScreenBody_MouseDown(object sender, MouseEventArgs e) {
        if (e.Button == MouseButtons.Left) {
            bDraw = true;
            // A press outside the current selection repaints the clean image and discards the
            // selection, so a new drag starts here.
            if (!rect.Contains(e.X, e.Y)) {
                this.CreateGraphics().DrawImage(srcImage, 0, 0);
                bShowRect = false;
                rect = new Rectangle();
            }
            if (!bShowRect) {
                rect.X = e.X;
                rect.Y = e.Y;
                startPoint = new Point(e.X, e.Y);
            } else {
                // With a selection shown, the press point becomes the reference for moving it.
                lastMouseX = e.X;
                lastMouseY = e.Y;
            }
            // If several handles contain the point, the last one wins; if none does, bFourSquare
            // stays false and the stale FindSquare is ignored.
            for (int i = 0; i < fourSquare.Length; i++) {
                if (fourSquare[i].Contains(e.X, e.Y)) {
                    bFourSquare = true;
                    FindSquare = i + 1;
                }
            }
        }
        if (e.Button == MouseButtons.Right) {
            // With no selection this closes the form; with one it only clears the selection and
            // restores the cross cursor.
            if (!bShowRect) {
                this.Close();
            } else {
                this.CreateGraphics().DrawImage(srcImage, 0, 0);
                bShowRect = false;
                rect = new Rectangle();
                this.Cursor = Cursors.Cross;
            }
        }
    }

    private void frmPub_ScreenBody_MouseUp(object sender, MouseEventArgs e) {
        if (e.Button == MouseButtons.Left) {
            bDraw = false;
            // Any left release marks a selection as shown, even a click without dragging; that
            // empty rect contains no point, so the next press starts over.
            bShowRect = true;
            bFourSquare = false;
        }
    }

    private void frmPub_ScreenBody_MouseMove(object sender, MouseEventArgs e) {
        try {
            if (!bShowRect) {
                if (bDraw) {
                    // Each move redraws from a fresh clone, which erases the previous outline; the
                    // clone is disposed after painting.
                    Image img = drawOnImage((Image)srcImage.Clone(), e.X, e.Y);
                    g.DrawImage(img, 0, 0);
                    img.Dispose();
                }
            } else {
                if (rect.Contains(e.X, e.Y)) {
                    if (bDraw && !bFourSquare) {
                        // Moves by the mouse delta: rect.X 40, last X 60 and mouse X 70 give
                        // rect.X 50, and 70 becomes the new reference.
                        rect.X = rect.X + e.X - lastMouseX;
                        rect.Y = rect.Y + e.Y - lastMouseY;
                        lastMouseX = e.X;
                        lastMouseY = e.Y;
                        drawRectOnImage((Image)srcImage.Clone(), rect);
                    }
                    if (!bDraw) {
                        this.Cursor = Cursors.NoMove2D;
                    }
                } else {
                    this.Cursor = Cursors.Cross;
                }
                // Resizing sits outside the containment test, so it keeps working when the pointer
                // leaves the rectangle.
                if (bFourSquare && bDraw) {
                    switch (FindSquare) {
                        case 6:
                            drawFourSquareOnImage((Image)srcImage.Clone(), e.X, e.Y, ResizeHandle.RightTop); break;
                        case 7:
                            drawFourSquareOnImage((Image)srcImage.Clone(), e.X, e.Y, ResizeHandle.Right); break;
                        case 8:
                            drawFourSquareOnImage((Image)srcImage.Clone(), e.X, e.Y, ResizeHandle.RightBottom); break;
                    }
                }
            }
        } catch (Exception) {
        }
    }

    /// <summary>
    /// Escape closes without copying anything.
    /// </summary>
    private void frmPub_ScreenBody_KeyDown(object sender, KeyEventArgs e) {
        if (e.KeyCode == Keys.Escape) {
            this.Close();
        }
    }

    /// <summary>
    /// Disposes the image it receives, so callers must pass a clone, never srcImage itself.
    /// </summary>
    void drawRectOnImage(Image img, Rectangle rect) {
        Graphics g = Graphics.FromImage(img);
        g.DrawRectangle(pen, rect.X, rect.Y, rect.Width, rect.Height);
        _drawRect(g);
        this.g.DrawImage(img, 0, 0);
        g.Dispose();
        img.Dispose();
    }

    /// <summary>
    /// Updates rect for the chosen handle, repaints through _drawRect and disposes img, so it too
    /// must receive a clone.
    /// </summary>
    void drawFourSquareOnImage(Image img, int mouseX, int mouseY, ResizeHandle pos) {
        Graphics g = Graphics.FromImage(img);
        ResizeHandle minus = pos;
        switch (minus) {
            case ResizeHandle.LeftTop:
                rect.Y = mouseY;
                break;
            case ResizeHandle.Right:
                // Dragged past the left edge, the rectangle grows leftward by the distance moved
                // since lastMouseX, and its X follows the mouse.
                if (mouseX < rect.X) {
                    rect.Size = new Size(lastMouseX - mouseX + rect.Width, rect.Height);
                    rect.X = mouseX;
                    lastMouseX = mouseX;
                } else {
                    rect.Size = new Size(mouseX - rect.X, rect.Height);
                }
                break;
            case ResizeHandle.RightBottom:
                // Width and height follow the mouse from the fixed top-left corner; moving above
                // or left of it gives negative sizes.
                rect.Size = new Size(mouseX - rect.X, mouseY - rect.Y);
                break;
            case ResizeHandle.RightTop:
                // The top edge follows the mouse, keeping the bottom edge in place.
                rect.Size = new Size(mouseX - rect.X, rect.Bottom - mouseY);
                // Must follow the size line, which reads rect.Bottom before Y moves: with Y 80 and
                // height 40 (bottom 120) and mouse Y 70, the height becomes 50 and Y becomes 70,
                // so the bottom stays at 120.
                rect.Y = mouseY;
                break;
            default:
                break;
        }
        _drawRect(g);
        this.g.DrawImage(img, 0, 0);
        g.Dispose();
        img.Dispose();
    }

    #region 组件设计器生成的代码
    private System.ComponentModel.IContainer components = null;
    private System.Windows.Forms.ToolTip toolTip1;

    /// <summary> 
    /// 清理所有正在使用的资源。
    /// </summary>
    protected override void Dispose(bool disposing) {
        if (disposing && (components != null)) {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    void InitializeComponent() {
        this.components = new System.ComponentModel.Container();
        this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
        this.SuspendLayout();
        // 
        // toolTip1
        // 
        this.toolTip1.ShowAlways = true;
        // 
        // frmPub_ScreenBody
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(292, 273);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
        this.Name = "frmPub_ScreenBody";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
        this.Text = "frmPub_ScreenBody";
        this.Load += new System.EventHandler(this.frmPub_ScreenBody_Load);
        this.DoubleClick += new System.EventHandler(this.frmPub_ScreenBody_DoubleClick);
        this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.frmPub_ScreenBody_KeyDown);
        this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.frmPub_ScreenBody_MouseDown);
        this.MouseMove += new System.Windows.Forms.MouseEventHandler(this.frmPub_ScreenBody_MouseMove);
        this.MouseUp += new System.Windows.Forms.MouseEventHandler(this.frmPub_ScreenBody_MouseUp);
        this.ResumeLayout(false);

    }
    #endregion
}
