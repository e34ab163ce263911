/*
 * Runs a modal full-screen screenshot picker. ShowAndReturn stores the base image, and Load
 * maximizes the borderless form, shows that image as the background and creates the one Graphics
 * and dash-dot Pen that all later drawing uses. The mouse handlers share the selection state: a
 * left drag grows a rectangle from an anchor point, the release fixes it, and later drags either
 * move it or pull one of three resize handles. Each redraw paints the outline and eight handles
 * onto a clone of the base image, shows that clone on the form and then disposes it. A left
 * double-click inside the selection copies that screen area to the clipboard and closes with OK,
 * while Escape, or a right click with nothing selected, closes without copying.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Drawing.Drawing2D;

namespace PELLEVIA
{
    /// <summary>
    /// Full-screen overlay that shows a captured screen image, lets the user drag out a rectangle,
    /// move it or resize it by its handles, and on double-click copies that screen area to the
    /// clipboard.
    /// </summary>
    public class frmPub_ScreenBody : Form
    {
        /// <summary>
        /// Form-surface Graphics made once in Load; every frame is drawn through it rather than in
        /// a Paint handler.
        /// </summary>
        private Graphics g = null;
        private Pen p = null;
        /// <summary>
        /// True from a left press until the left release; MouseMove draws, moves or resizes only
        /// while it is set.
        /// </summary>
        private bool dragging = false;
        /// <summary>
        /// The base image. All drawing goes to clones of it, so it stays unmarked and can repaint
        /// the plain screen.
        /// </summary>
        private Image bitmap = null;

        /// <summary>
        /// Selection in client coordinates; the double-click copy passes these same values to
        /// CopyFromScreen as screen coordinates.
        /// </summary>
        private Rectangle rectangle = new Rectangle();

        /// <summary>
        /// False while a new rectangle is being dragged out; true after the left release, when
        /// drags move or resize it instead.
        /// </summary>
        private bool IsSelectRectangle = false;
        /// <summary>
        /// Fixed corner the new rectangle grows from, set by the press that starts it.
        /// </summary>
        private Point prePoint = new Point();

        private bool IsSelectHandler = false;
        /// <summary>
        /// Hit boxes of the eight handles, refreshed by RangeHandler on each redraw and tested by
        /// MouseDown.
        /// </summary>
        private Rectangle[] rectanglehandler = null;
        private int handlernum = 0;
        /// <summary>
        /// Last mouse position seen while moving or resizing from the west handle; each move step
        /// adds only the change since this point.
        /// </summary>
        private int m_x;
        private int m_y;

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.ToolTip toolTip1;

        /// <summary>
        /// DrawHandler acts on North, West, Southeast and Northeast; MouseMove picks West,
        /// Northeast or Southeast from the grabbed handler.
        /// </summary>
        private enum HandlerMode
        {
            None = 0,
            North = 1,
            South = 2,
            West = 3,
            Northeast = 4,
            Southeast = 5,
            Southwest = 6,
            Northwest = 7
        }

        private struct HandlerRange
        {
            public int X;
            public int Y;
            public int Width;
            public int Height;
            public Rectangle[] Handlers;

            public void Init( int x, int y, int width, int height, int count )
            {
                X = x;
                Y = y;
                Width = width;
                Height = height;
                Handlers = new Rectangle[count];
            }
        }

        public frmPub_ScreenBody()
        {
            InitializeComponent();
        }

        #region Dispose③
        protected override void Dispose( bool disposing )
        {
            if( disposing && this.components != null ) {
                this.components.Dispose();
            }
            base.Dispose( disposing );
        }
        #endregion

        #region InitializeComponent④
        /// <summary>
        /// Registers the load, double-click, key and mouse handlers; the size and start position
        /// set here are replaced when Load maximizes the form.
        /// </summary>
        private void InitializeComponent() {
            this.components = new System.ComponentModel.Container();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.SuspendLayout();

            toolTip1.ShowAlways = true;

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

        #region 实现截图①
        /// <summary>
        /// Shows the overlay modally over baseImage and returns OK only when an area was copied to
        /// the clipboard.
        /// </summary>
        public DialogResult ShowAndReturn( Image baseImage )
        {
            // Load reads bitmap, so it has to be set before ShowDialog.
            this.bitmap = baseImage;
            this.ShowDialog();
            // OK comes only from the double-click handler; the other Close calls on this modal
            // dialog leave Cancel.
            return this.DialogResult;
        }
        #endregion

        #region 窗体初创⑤
        private void frmPub_ScreenBody_Load( object sender, EventArgs e )
        {
            this.WindowState = FormWindowState.Maximized;
            // Made once here and reused by every later frame that is shown on the form.
            g = this.CreateGraphics();
            p = new Pen( Brushes.Black );
            p.DashStyle = DashStyle.DashDot;
            this.BackgroundImage = this.bitmap;
            this.dragging = false;
            rectangle = new Rectangle();
            this.IsSelectRectangle = false;
            this.IsSelectHandler = false;
            // Eight 4x4 handle rectangles; their positions start at the origin here.
            this.rectanglehandler = new Rectangle[8];
            for( int i = 0; i < this.rectanglehandler.Length; i++ ) {
                this.rectanglehandler[i].Size = new Size( 4, 4 );
            }
            this.Cursor = Cursors.Cross;
        }
        #endregion


        #region 画矩形
        /// <summary>
        /// Grows the rectangle from the anchor prePoint to (x, y) in any direction, e.g. anchor
        /// (100,100) and mouse (40,60) give X 40, Y 60, size 60 by 40.
        /// </summary>
        private void DrawRange( Graphics g, int x, int y )
        {
            int width = 0;
            int height = 0;
            if( y < prePoint.Y ) {
                rectangle.Y = y;
                height = prePoint.Y - y;
            } else {
                rectangle.Y = prePoint.Y;
                height = y - prePoint.Y;
            }
            if( x < prePoint.X ) {
                rectangle.X = x;
                width = prePoint.X - x;
            } else {
                rectangle.X = prePoint.X;
                width = x - prePoint.X;
            }
            rectangle.Size = new Size( width, height );
            // Drawing the handles also stores their positions for the next MouseDown hit test.
            this.RangeHandler( g );
        }

        #endregion

        #region 绘制截屏矩形
        private void RangeHandler( Graphics g )
        {
            g.DrawRectangle( this.p, this.rectangle );
            // Right and bottom handles are pulled in by their 4-pixel size, and the middle ones
            // are shifted by half of it, so all eight sit inside the outline; e.g. X 100 and width
            // 60 give right handle x 156 and middle x 128.
            int l = rectangle.X, t = rectangle.Y, r = rectangle.Right - 4, b = rectangle.Bottom - 4;
            int mx = rectangle.X + rectangle.Width / 2 - 2, my = rectangle.Y + rectangle.Height / 2 - 2;
            // Index order is top-left, top-middle, right-middle, bottom-middle, bottom-left,
            // top-right, left-middle, bottom-right; MouseMove's one-based numbers 6, 7 and 8 refer
            // to the last three.
            this.rectanglehandler[0].Location = new Point( l, t );
            this.rectanglehandler[1].Location = new Point( mx, t );
            this.rectanglehandler[2].Location = new Point( r, my );
            this.rectanglehandler[3].Location = new Point( mx, b );
            this.rectanglehandler[4].Location = new Point( l, b );
            this.rectanglehandler[5].Location = new Point( r, t );
            this.rectanglehandler[6].Location = new Point( l, my );
            this.rectanglehandler[7].Location = new Point( r, b );
            for( int i = 0; i < this.rectanglehandler.Length; i++ ) {
                g.FillRectangle( Brushes.Black, this.rectanglehandler[i] );
            }
        }
        #endregion

        #region 移动绘制截屏矩形
        /// <summary>
        /// Draws the updated rectangle onto the given clone and returns it; the caller shows and
        /// disposes it.
        /// </summary>
        private Image DrawMove( Image image, int x, int y )
        {
            Graphics g = Graphics.FromImage( image );
            this.DrawRange( g, x, y );
            g.Dispose();
            return image;
        }
        #endregion

        #region 鼠标双击⑦
        private void frmPub_ScreenBody_DoubleClick( object sender, EventArgs e )
        {
            // A zero-size rectangle contains no point, so a double-click before any drag does
            // nothing, and the Bitmap below never gets a zero size.
            if( ( (MouseEventArgs)e ).Button == MouseButtons.Left && rectangle.Contains( ( (MouseEventArgs)e ).X, ( (MouseEventArgs)e ).Y ) ) {
                Image image = new Bitmap( rectangle.Width, rectangle.Height );
                Graphics g = Graphics.FromImage( image );
                // The copy starts one pixel inside the outline, so the dashed border line itself
                // is not captured.
                g.CopyFromScreen( rectangle.X + 1, rectangle.Y + 1, 0, 0, rectangle.Size );
                System.Windows.Forms.Clipboard.SetImage( image );
                this.DialogResult = DialogResult.OK;
                this.Close();
            }
        }
        #endregion

        #region 鼠标按下⑥
        private void frmPub_ScreenBody_MouseDown( object sender, MouseEventArgs e )
        {
            if( e.Button == MouseButtons.Left ) {
                this.dragging = true;
                // A left press outside the current rectangle throws away the selection and
                // repaints the plain image, so the press starts a new rectangle.
                if( !rectangle.Contains( e.X, e.Y ) ) {
                    this.CreateGraphics().DrawImage( bitmap, 0, 0 );
                    this.IsSelectRectangle = false;
                    rectangle = new Rectangle();
                }

                // A new selection is anchored at the press point; an existing one records the
                // press point as the start of a move or resize.
                if( !this.IsSelectRectangle ) {
                    rectangle.X = e.X;
                    rectangle.Y = e.Y;
                    prePoint = new Point( e.X, e.Y );
                } else {
                    m_x = e.X;
                    m_y = e.Y;
                }

                // handlernum is stored one-based; 0 means no handler has been hit yet.
                for( int i = 0; i < this.rectanglehandler.Length; i++ ) {
                    if( this.rectanglehandler[i].Contains( e.X, e.Y ) ) {
                        this.IsSelectHandler = true;
                        handlernum = i + 1;
                    }
                }
            }
            // Right click with no selection closes the overlay; with a selection it only clears
            // that selection.
            if( e.Button == MouseButtons.Right ) {
                if( !this.IsSelectRectangle ) {
                    this.Close();
                } else {
                    this.CreateGraphics().DrawImage( bitmap, 0, 0 );
                    this.IsSelectRectangle = false;
                    rectangle = new Rectangle();
                    // The cursor goes back to the crosshair used while drawing a new rectangle.
                    this.Cursor = Cursors.Cross;
                }
            }
        }
        #endregion

        #region 鼠标抬起
        private void frmPub_ScreenBody_MouseUp( object sender, MouseEventArgs e )
        {
            if( e.Button == MouseButtons.Left ) {
                this.dragging = false;
                // Releasing the left button always marks the selection as made, even after a click
                // without any drag.
                this.IsSelectRectangle = true;
                // The grabbed handle is dropped, so the next drag moves the rectangle unless it
                // starts on a handle again.
                this.IsSelectHandler = false;
            }
        }
        #endregion

        #region 鼠标移动⑧
        private void frmPub_ScreenBody_MouseMove( object sender, MouseEventArgs e )
        {
            try {
                //未选中截屏范围
                if( !this.IsSelectRectangle ) {
                    // Before the release, each drag event redraws the rectangle from prePoint to
                    // the pointer.
                    if( this.dragging ) {
                        // Each frame draws on a fresh clone of the base image, so earlier outlines
                        // never accumulate; the clone is disposed after it is painted.
                        Image image = this.DrawMove( (System.Drawing.Image)this.bitmap.Clone(), e.X, e.Y );
                        g.DrawImage( image, 0, 0 );
                        image.Dispose();
                    }
                }//已选中截屏范围，进行移动操作
                else {
                    // Moving happens only while the pointer stays inside the rectangle; resizing
                    // below is outside this test and goes on when the pointer leaves it.
                    if( rectangle.Contains( e.X, e.Y ) ) {
                        if( this.dragging && !this.IsSelectHandler ) {
                            // Moves by the mouse delta since the last event, e.g. m_x 100 and e.X
                            // 110 shift the rectangle right by 10.
                            rectangle.X = rectangle.X + e.X - m_x;
                            rectangle.Y = rectangle.Y + e.Y - m_y;
                            m_x = e.X;
                            m_y = e.Y;
                            // DrawMoveRelease disposes this clone after it is shown.
                            this.DrawMoveRelease( (System.Drawing.Image)this.bitmap.Clone(), rectangle );
                        }
                        if( !this.dragging ) {
                            this.Cursor = Cursors.NoMove2D;
                        }
                    } else {
                        this.Cursor = Cursors.Cross;
                    }
                    if( this.IsSelectHandler && this.dragging ) {
                        // Only handler numbers 6, 7 and 8 resize; any other grabbed handler number
                        // does nothing here.
                        switch( this.handlernum ) {
                            // 6 is the top-right handle, 7 the left-middle one and 8 the
                            // bottom-right one, each one above its array index.
                            case 6:
                                this.DrawHandler( (System.Drawing.Image)this.bitmap.Clone(), e.X, e.Y, HandlerMode.Northeast );
                                break;
                            case 7:
                                this.DrawHandler( (System.Drawing.Image)this.bitmap.Clone(), e.X, e.Y, HandlerMode.West );
                                break;
                            case 8:
                                this.DrawHandler( (System.Drawing.Image)this.bitmap.Clone(), e.X, e.Y, HandlerMode.Southeast );
                                break;
                        }
                    }
                }
            } catch( Exception ) { }
        }
        #endregion

        #region 按键按下⑨
        /// <summary>
        /// Escape closes without copying, so ShowAndReturn does not return OK.
        /// </summary>
        private void frmPub_ScreenBody_KeyDown( object sender, KeyEventArgs e )//按ESC退出
        {
            if( e.KeyCode == Keys.Escape ) {
                this.Close();
            }
        }
        #endregion

        #region 移动后重绘截屏矩形
        /// <summary>
        /// Paints the outline at range and the handles onto image, shows it on the form and
        /// disposes image, so callers must pass a clone and never bitmap itself.
        /// </summary>
        private void DrawMoveRelease( Image image, Rectangle range )
        {
            Graphics graphics = Graphics.FromImage( image );
            graphics.DrawRectangle( this.p, range.X, range.Y, range.Width, range.Height );
            this.RangeHandler( graphics );
            this.g.DrawImage( image, 0, 0 );
            graphics.Dispose();
            image.Dispose();
        }
        #endregion

        #region 拖动控制点调整截屏矩形
        /// <summary>
        /// Resizes rectangle from the pointer according to mode, then paints the outline and
        /// handles on image, shows it and disposes image.
        /// </summary>
        private void DrawHandler( Image image, int x, int y, HandlerMode mode )
        {
            Graphics graphics = Graphics.FromImage( image );
            switch( mode ) {
                case HandlerMode.North:
                    rectangle.Y = y;
                    break;
                case HandlerMode.West:
                    if( x < rectangle.X ) {
                        // Dragging the west edge left widens by the distance moved from m_x and
                        // moves X with it, keeping the right edge fixed.
                        rectangle.Size = new Size( m_x - x + rectangle.Width, rectangle.Height );
                        rectangle.X = x;
                        m_x = x;
                    } else {
                        // Moving to the right of the left edge keeps Right fixed, e.g. Right 160
                        // and x 110 give X 110 and width 50.
                        rectangle.Size = new Size( rectangle.Right - x, rectangle.Height );
                        rectangle.X = x;
                        m_x = x;
                    }
                    break;
                case HandlerMode.Southeast:
                    // The top-left corner stays put, e.g. X 100, Y 50 and pointer (180, 130) give
                    // 80 by 80.
                    rectangle.Size = new Size( x - rectangle.X, y - rectangle.Y );
                    break;
                case HandlerMode.Northeast:
                    // The top edge follows y, keeping the bottom edge in place.
                    rectangle.Size = new Size( x - rectangle.X, rectangle.Bottom - y );
                    // Width follows x from the fixed left edge; e.g. Bottom 200 and y 150 give
                    // height 50 before Y becomes 150.
                    rectangle.Y = y;
                    break;
            }
            // RangeHandler also refreshes the handle hit boxes for the new size.
            this.RangeHandler( graphics );
            this.g.DrawImage( image, 0, 0 );
            graphics.Dispose();
            image.Dispose();
        }
        #endregion

    }
}
