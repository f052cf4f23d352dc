/*
 * Implements a borderless Windows Forms window, clipped to a rounded rectangle, that the user
 * moves or resizes by dragging with the left mouse button. Mouse-down records the cursor offset
 * and the form's four screen edges, and sorts the cursor into a corner, edge or interior zone that
 * decides which edges follow the mouse and within what limits. While dragging, mouse-move draws an
 * inverted dashed frame at the new bounds and erases the previous one. Mouse-up erases the frame,
 * applies the final bounds and calls a virtual hook if they changed. Every resize rebuilds the
 * window region.
 */
namespace ExControls
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Windows.Forms;

    public class RoundCornerForm : Form
    {
        private const int CS_DROPSHADOW = 0x20000;
        private bool m_bEraseRect = false;
        private bool m_bResizeOperation = false;
        private Rectangle m_rc = new Rectangle();
        /// <summary>
        /// Per-corner radii handed to Helper.GetRoundRectPath whenever the window region is
        /// rebuilt.
        /// </summary>
        private Helper.RadiusSetting m_radiusSetting = new Helper.RadiusSetting(10f, 10f, 10f, 10f);
        private bool m_resizeEnable = true;
        private float m_radius = 10f;
        /// <summary>
        /// Points at one of the four edge boxes below, or is null, so that DrawResizedForm can
        /// write the mouse X into whichever vertical edge the grabbed zone moves.
        /// </summary>
        private RefInt32 changingX;
        private RefInt32 changingY;
        private CursorResizeType m_cusrorResizeType;
        private IContainer components;
        /// <summary>
        /// Equals int.MaxValue, the starting value of every RefInt32.
        /// </summary>
        private const int dontChangeVal = 0x7fffffff;
        private int desktopMaxX;
        private int desktopMaxY;
        private int desktopMinX;
        private int desktopMinY;
        /// <summary>
        /// Width and height of the band around each edge that counts as a resize grip; the
        /// constructor replaces both starting values.
        /// </summary>
        private int m_deltaX = 10;
        private int m_deltaY = 11;
        private bool m_isDrag;
        private double m_form_opasity;
        /// <summary>
        /// Last bounds reported to OnFormSizeChange; the -99999 start makes the first mouse-up that
        /// checks them always report.
        /// </summary>
        private int m_formH = -99999;
        private int m_formW = -99999;
        private int m_formX = -99999;
        private int m_formY = -99999;
        private int m_ResizeMaxX;
        private int m_ResizeMaxY;
        private int m_ResizeMinX;
        private int m_ResizeMinY;
        /// <summary>
        /// Screen coordinates of the four edges during a drag, filled on each left mouse-down and
        /// updated through changingX and changingY.
        /// </summary>
        private RefInt32 rBottomY = new RefInt32();
        private RefInt32 rLeftX = new RefInt32();
        private RefInt32 rRightX = new RefInt32();
        private RefInt32 rTopY = new RefInt32();
        /// <summary>
        /// Offset of the cursor from the form's top-left corner at mouse-down, kept constant while
        /// moving.
        /// </summary>
        private Size mouseDistance;
        private const int minFormHeight = 150;
        /// <summary>
        /// 0x1a7 is 423 pixels, the narrowest width a resize may leave.
        /// </summary>
        private const int minFormWidth = 0x1a7;

        public RoundCornerForm()
        {
            this.InitializeComponent();
            Rectangle workingArea = SystemInformation.WorkingArea;
            this.desktopMinX = workingArea.X;
            this.desktopMaxX = workingArea.Right;
            this.desktopMinY = workingArea.Y;
            // The bottom limit comes from the virtual screen, unlike the other three limits, which
            // come from the working area.
            this.desktopMaxY = SystemInformation.VirtualScreen.Bottom;
            this.m_ResizeMaxX = this.desktopMaxX;
            this.m_ResizeMinX = this.desktopMinX;
            this.m_ResizeMaxY = this.desktopMaxY;
            this.m_ResizeMinY = this.desktopMinY;
            // Integer division truncates; for a 1920 x 1040 working area, deltaX = 1920*8/1280 =
            // 12 and deltaY = 1040*6/768 = 8.
            this.m_deltaX = (workingArea.Width * 8) / 0x500;
            this.m_deltaY = (workingArea.Height * 6) / 0x300;
        }

        /// <summary>
        /// With true it moves the real form so the stored cursor offset is kept; with false it only
        /// moves the preview frame.
        /// </summary>
        private void DrawMovedForm(bool bDrawFormDuringDragging)
        {
            if (bDrawFormDuringDragging)
            {
                this.Location = new Point(Control.MousePosition.X - this.mouseDistance.Width, Control.MousePosition.Y - this.mouseDistance.Height);
            }
            else
            {
                // DrawReversibleFrame inverts the screen pixels, so drawing the old rectangle a
                // second time restores them before the new one is drawn.
                if (this.m_bEraseRect)
                {
                    this.DrawRectangle(this.m_rc);
                }
                this.m_rc.X = Control.MousePosition.X - this.mouseDistance.Width;
                this.m_rc.Y = Control.MousePosition.Y - this.mouseDistance.Height;
                this.m_rc.Width = this.Width;
                this.m_rc.Height = this.Height;
                this.DrawRectangle(this.m_rc);
                this.m_bEraseRect = true;
            }
        }

        private void DrawRectangle(Rectangle rc)
        {
            ControlPaint.DrawReversibleFrame(rc, Color.Navy, FrameStyle.Dashed);
        }

        /// <summary>
        /// Only an edge box that changingX or changingY points at is moved, and only while the
        /// mouse stays strictly inside the limits from SetResizeLimits; outside them the edge stays
        /// at its last accepted value.
        /// </summary>
        private void DrawResizedForm(bool bDrawFormDuringDragging)
        {
            if ((Control.MousePosition.X < this.m_ResizeMaxX) && ((Control.MousePosition.X > this.m_ResizeMinX) && (this.changingX != null)))
            {
                this.changingX.i = Control.MousePosition.X;
            }
            if ((Control.MousePosition.Y < this.m_ResizeMaxY) && ((Control.MousePosition.Y > this.m_ResizeMinY) && (this.changingY != null)))
            {
                this.changingY.i = Control.MousePosition.Y;
            }
            if (bDrawFormDuringDragging)
            {
                // Size is set before Location, with layout of the form and its direct Panel
                // children suspended so they are not laid out between the two steps.
                this.SuspendLayoutSubControls(this);
                Size size = new Size(this.rRightX.i - this.rLeftX.i, this.rBottomY.i - this.rTopY.i);
                if (this.Size != size)
                {
                    this.Size = size;
                }
                if ((this.Location.X != this.rLeftX.i) || (this.Location.Y != this.rTopY.i))
                {
                    this.Location = new Point(this.rLeftX.i, this.rTopY.i);
                }
                this.ResumeLayoutSubControls(this);
            }
            else
            {
                if (this.m_bEraseRect)
                {
                    this.DrawRectangle(this.m_rc);
                }
                this.m_rc.X = this.rLeftX.i;
                this.m_rc.Y = this.rTopY.i;
                this.m_rc.Width = this.rRightX.i - this.rLeftX.i;
                this.m_rc.Height = this.rBottomY.i - this.rTopY.i;
                this.DrawRectangle(this.m_rc);
                this.m_bEraseRect = true;
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds a borderless window with a client area of 0x185 x 0x147 (389 x 327) and wires the
        /// load, deactivate, resize and mouse handlers that provide moving and resizing.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new SizeF(8f, 16f);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(0x185, 0x147);
            this.FormBorderStyle = FormBorderStyle.None;
            this.Margin = new Padding(4, 4, 4, 4);
            this.Name = "RoundCornerForm";
            this.Text = "RoundRectForm";
            this.Deactivate += new EventHandler(this.RoundCornerForm_Deactivate);
            this.Load += new EventHandler(this.RoundCornerForm_Load);
            this.MouseUp += new MouseEventHandler(this.RoundRectForm_MouseUp);
            this.MouseDown += new MouseEventHandler(this.RoundRectForm_MouseDown);
            this.Resize += new EventHandler(this.RoundRectForm_Resize);
            this.MouseMove += new MouseEventHandler(this.RoundRectForm_MouseMove);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Virtual hook called from mouse-up once the form's location or size differs from the last
        /// reported bounds; the base does nothing.
        /// </summary>
        public virtual void OnFormSizeChange()
        {
        }

        /// <summary>
        /// The grabbed zone picks the edges that follow the mouse and the limits that keep the
        /// opposite edge at least minFormWidth or minFormHeight away. For TopLeft with right edge
        /// 1000 and bottom edge 800, the left edge must stay below 577 and the top edge below 650.
        /// A -1 limit falls back to the desktop bound.
        /// </summary>
        private void OnMouseDown_SetResizingParams(CursorResizeType resizeType)
        {
            switch (resizeType)
            {
                case CursorResizeType.TopLeft:
                    this.changingX = this.rLeftX;
                    this.changingY = this.rTopY;
                    this.SetResizeLimits(this.rRightX.i - minFormWidth, -1, this.rBottomY.i - minFormHeight, -1);
                    return;

                case CursorResizeType.TopLine:
                    this.changingX = null;
                    this.changingY = this.rTopY;
                    this.SetResizeLimits(-1, -1, this.rBottomY.i - minFormHeight, -1);
                    return;

                case CursorResizeType.TopRight:
                    this.changingX = this.rRightX;
                    this.changingY = this.rTopY;
                    this.SetResizeLimits(-1, this.rLeftX.i + minFormWidth, this.rBottomY.i - minFormHeight, -1);
                    return;

                case CursorResizeType.BottomLeft:
                    this.changingX = this.rLeftX;
                    this.changingY = this.rBottomY;
                    this.SetResizeLimits(this.rRightX.i - minFormWidth, -1, -1, this.rTopY.i + minFormHeight);
                    return;

                case CursorResizeType.BottomLine:
                    this.changingX = null;
                    this.changingY = this.rBottomY;
                    this.SetResizeLimits(-1, -1, -1, this.rTopY.i + minFormHeight);
                    return;

                case CursorResizeType.BottomRight:
                    this.changingX = this.rRightX;
                    this.changingY = this.rBottomY;
                    this.SetResizeLimits(-1, this.rLeftX.i + minFormWidth, -1, this.rTopY.i + minFormHeight);
                    return;

                case CursorResizeType.LeftLine:
                    this.changingX = this.rLeftX;
                    this.changingY = null;
                    this.SetResizeLimits(this.rRightX.i - minFormWidth, -1, -1, -1);
                    return;

                case CursorResizeType.RightLine:
                    this.changingX = this.rRightX;
                    this.changingY = null;
                    this.SetResizeLimits(-1, this.rLeftX.i + minFormWidth, -1, -1);
                    return;

                // None also clears the resize flag, although mouse-down sets that flag itself
                // after this call.
                case CursorResizeType.None:
                    this.m_bResizeOperation = false;
                    return;
            }
        }

        /// <summary>
        /// Recursively attaches the form's mouse handlers to every descendant control except
        /// DataGridView, ComboBox, TextBox and Button, so a drag can begin over labels or panels.
        /// The excluded controls keep their own mouse handling, but their children are still
        /// visited.
        /// </summary>
        protected void PropogateEvents(Control control)
        {
            foreach (Control child in control.Controls)
            {
                if (((!(child is DataGridView) && !(child is ComboBox)) && !(child is TextBox)) && !(child is Button))
                {
                    child.MouseDown += new MouseEventHandler(this.RoundRectForm_MouseDown);
                    child.MouseUp += new MouseEventHandler(this.RoundRectForm_MouseUp);
                    child.MouseMove += new MouseEventHandler(this.RoundRectForm_MouseMove);
                }
                this.PropogateEvents(child);
            }
        }

        /// <summary>
        /// Resumes only direct children whose exact type is Panel, not subclasses, and then resumes
        /// the form with a layout pass.
        /// </summary>
        protected void ResumeLayoutSubControls(Control control)
        {
            foreach (Control child in control.Controls)
            {
                if (child.GetType() == typeof(Panel))
                {
                    child.ResumeLayout(false);
                }
            }
            this.ResumeLayout(true);
        }

        /// <summary>
        /// Uses screen coordinates and absolute distances, so the grip band reaches delta pixels on
        /// both sides of each edge. Left is tested before right and top before bottom, so on a form
        /// narrower than two bands the left zones win. Example: with the form at X=100, width 500
        /// and deltaX 12, a mouse at X=595 gives distRight 5 and a right-side zone.
        /// </summary>
        private CursorResizeType RoundCornerForm_DetectCursor()
        {
            int distLeft = Math.Abs(Control.MousePosition.X - base.Location.X);
            int distRight = Math.Abs(Control.MousePosition.X - (base.Location.X + base.Width));
            int distTop = Math.Abs(Control.MousePosition.Y - base.Location.Y);
            int distBottom = Math.Abs(Control.MousePosition.Y - (base.Location.Y + base.Height));
            if (distLeft < this.m_deltaX)
            {
                if (distTop < this.m_deltaY)
                {
                    base.Cursor = Cursors.SizeNWSE;
                    return CursorResizeType.TopLeft;
                }
                if (distBottom < this.m_deltaY)
                {
                    base.Cursor = Cursors.SizeNESW;
                    return CursorResizeType.BottomLeft;
                }
                base.Cursor = Cursors.SizeWE;
                return CursorResizeType.LeftLine;
            }
            else if (distRight < this.m_deltaX)
            {
                if (distTop < this.m_deltaY)
                {
                    base.Cursor = Cursors.SizeNESW;
                    return CursorResizeType.TopRight;
                }
                if (distBottom < this.m_deltaY)
                {
                    base.Cursor = Cursors.SizeNWSE;
                    return CursorResizeType.BottomRight;
                }
                base.Cursor = Cursors.SizeWE;
                return CursorResizeType.RightLine;
            }
            else
            {
                if (distTop < this.m_deltaY)
                {
                    base.Cursor = Cursors.SizeNS;
                    return CursorResizeType.TopLine;
                }
                if (distBottom < this.m_deltaY)
                {
                    base.Cursor = Cursors.SizeNS;
                    return CursorResizeType.BottomLine;
                }
                base.Cursor = Cursors.Arrow;
                return CursorResizeType.None;
            }
        }

        /// <summary>
        /// Losing activation ends any drag so later mouse moves stop drawing frames.
        /// </summary>
        private void RoundCornerForm_Deactivate(object sender, EventArgs e)
        {
            this.m_isDrag = false;
        }

        private void RoundCornerForm_Load(object sender, EventArgs e)
        {
            // Runs at load so the form's child controls can receive the forwarded handlers.
            this.PropogateEvents(this);
        }

        internal void RoundRectForm_MouseDown(object sender, MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                // The four edges are captured from the current bounds before the zone is chosen,
                // because the resize limits are derived from them.
                this.mouseDistance = new Size(Control.MousePosition.X - base.Location.X, Control.MousePosition.Y - base.Location.Y);
                this.m_isDrag = e.Button == MouseButtons.Left;
                this.m_cusrorResizeType = this.RoundCornerForm_DetectCursor();
                this.rLeftX.i = base.Location.X;
                this.rTopY.i = base.Location.Y;
                this.rRightX.i = base.Location.X + base.Width;
                this.rBottomY.i = base.Location.Y + base.Height;
                if (this.m_cusrorResizeType != CursorResizeType.None)
                {
                    this.OnMouseDown_SetResizingParams(this.m_cusrorResizeType);
                    // When ResizeEnable is false, a press on an edge still sets up edge tracking,
                    // but the drag moves the form instead of resizing it.
                    this.m_bResizeOperation = this.m_resizeEnable;
                }
                else
                {
                    this.m_bResizeOperation = false;
                }
            }
        }

        internal void RoundRectForm_MouseMove(object sender, MouseEventArgs e)
        {
            if (this.m_isDrag)
            {
                if (!this.m_bResizeOperation)
                {
                    this.DrawMovedForm(false);
                }
                else
                {
                    this.DrawResizedForm(false);
                }
            }
            else
            {
                // Without a drag, the call only updates the cursor shape to show the zone under
                // the mouse.
                this.RoundCornerForm_DetectCursor();
            }
        }

        internal void RoundRectForm_MouseUp(object sender, MouseEventArgs e)
        {
            if (this.m_isDrag)
            {
                // The last preview frame is erased before the real bounds change, so no inverted
                // pixels are left on screen.
                if (this.m_bEraseRect)
                {
                    this.DrawRectangle(this.m_rc);
                }
                this.m_bEraseRect = false;
                base.Cursor = Cursors.Arrow;
                if (this.m_bResizeOperation)
                {
                    // The final call reads the mouse position once more, so the applied bounds may
                    // differ from the last frame drawn.
                    this.DrawResizedForm(true);
                }
                else
                {
                    this.DrawMovedForm(true);
                }
            }
            this.m_isDrag = false;
            // This runs on every mouse-up, even without a drag, so any bounds change since the
            // last report triggers OnFormSizeChange.
            if ((((this.m_formX != base.Location.X) || (this.m_formY != base.Location.Y)) || (this.m_formW != this.Width)) || (this.m_formH != this.Height))
            {
                this.m_formX = base.Location.X;
                this.m_formY = base.Location.Y;
                this.m_formW = this.Width;
                this.m_formH = this.Height;
                this.OnFormSizeChange();
            }
        }

        private void RoundRectForm_Resize(object sender, EventArgs e)
        {
            // The region is built from the form's size, so it must be rebuilt after every size
            // change or the window would keep its old clipping.
            this.SetRoundCornerPath();
            this.Invalidate();
        }

        /// <summary>
        /// -1 acts as a sentinel for the matching desktop bound.
        /// </summary>
        private void SetResizeLimits(int maxX, int minX, int maxY, int minY)
        {
            this.m_ResizeMaxX = (maxX != -1) ? maxX : this.desktopMaxX;
            this.m_ResizeMinX = (minX != -1) ? minX : this.desktopMinX;
            this.m_ResizeMaxY = (maxY != -1) ? maxY : this.desktopMaxY;
            this.m_ResizeMinY = (minY != -1) ? minY : this.desktopMinY;
        }

        private void SetRoundCornerPath()
        {
            // The rectangle is in window coordinates starting at 0,0, as Region requires.
            RectangleF bounds = new Rectangle(0, 0, this.Width, this.Height);
            GraphicsPath path = Helper.GetRoundRectPath(bounds, this.m_radiusSetting);
            Region oldRegion = this.Region;
            // The new region is assigned before the old one is disposed, and the path is freed
            // once the region has been built from it.
            this.Region = new Region(path);
            path.Dispose();
            if (oldRegion != null)
                oldRegion.Dispose();
        }

        /// <summary>
        /// Mirrors ResumeLayoutSubControls: only direct children whose exact type is Panel are
        /// suspended, then the form itself.
        /// </summary>
        protected void SuspendLayoutSubControls(Control control)
        {
            foreach (Control child in control.Controls)
            {
                if (child.GetType() == typeof(Panel))
                {
                    child.SuspendLayout();
                }
            }
            this.SuspendLayout();
        }

        [Category("Appearance")]
        public Helper.RadiusSetting Radiuses
        {
            get
            {
                return this.m_radiusSetting;
            }
            set
            {
                // Setting the radii rebuilds the region immediately, not on the next resize.
                this.m_radiusSetting = value;
                this.SetRoundCornerPath();
            }
        }

        public float Radius
        {
            get
            {
                return this.m_radius;
            }
            set
            {
                // Stores the value and requests a repaint; the region itself is built from
                // Radiuses.
                this.m_radius = value;
                this.Invalidate();
            }
        }

        public bool ResizeEnable
        {
            get
            {
                return this.m_resizeEnable;
            }
            set
            {
                // Read only at mouse-down, so a change takes effect from the next drag.
                this.m_resizeEnable = value;
            }
        }

        protected override CreateParams CreateParams
        {
            get
            {
                // The drop-shadow bit is OR-ed into the base class style so the other flags the
                // form asks for are kept.
                CreateParams createParams = base.CreateParams;
                // CS_DROPSHADOW gives the borderless window a shadow.
                createParams.ClassStyle |= CS_DROPSHADOW;
                return createParams;
            }
        }

        /// <summary>
        /// Zones returned by RoundCornerForm_DetectCursor; None means the interior, where a drag
        /// moves the form.
        /// </summary>
        private enum CursorResizeType
        {
            None,
            TopLeft,
            TopLine,
            TopRight,
            BottomLeft,
            BottomLine,
            BottomRight,
            LeftLine,
            RightLine
        }

        /// <summary>
        /// A mutable box for one coordinate, so changingX and changingY can alias an edge field and
        /// write through to it.
        /// </summary>
        private class RefInt32
        {
            public int i = dontChangeVal;
        }
    }
}
