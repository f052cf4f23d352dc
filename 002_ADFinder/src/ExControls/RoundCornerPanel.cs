namespace ExControls
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Windows.Forms;

    /// <summary>
    /// Panel clipped to a rounded rectangle, with two optional rounded border lines drawn inside
    /// it. Each border is inset from the panel edge by its own gap and has its own radius and
    /// colour, so an inner border can be drawn inside an outer one.
    /// </summary>
    public class RoundCornerPanel : Panel
    {
        private float m_radius = 10f;
        private Helper.RadiusSetting m_radiusSetting = new Helper.RadiusSetting(10f, 10f, 10f, 10f);
        private bool m_outerBorderEnabled = false;
        private Color m_outerBorderColor = Color.Blue;
        private float m_outerBorderGap = 2f;
        private float m_outerBorderRadius = 10f;
        private bool m_innerBorderEnabled = false;
        private Color m_innerBorderColor = Color.Black;
        private float m_innerBorderGap = 6f;
        private float m_innerBorderRadius = 10f;

        public RoundCornerPanel(IContainer container)
        {
            if (container != null)
            {
                container.Add(this);
            }
            // The whole panel is repainted on resize because the borders follow the size.
            this.SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            this.SetRoundCornerPath();
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            // The region is rebuilt on every size change so the rounded clipping follows the new
            // size; ResizeRedraw then repaints the borders.
            this.SetRoundCornerPath();
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
            if (this.m_outerBorderEnabled)
            {
                this.DrawBorder(e.Graphics, this.m_outerBorderColor, this.m_outerBorderGap, this.m_outerBorderRadius);
            }
            if (this.m_innerBorderEnabled)
            {
                this.DrawBorder(e.Graphics, this.m_innerBorderColor, this.m_innerBorderGap, this.m_innerBorderRadius);
            }
        }

        /// <summary>
        /// Draws a one-pixel rounded frame inset by gap on every side. The far edges are pulled in
        /// by one more pixel so the line stays inside the client area. For example, a 145x86 panel
        /// with gap 3 gets a frame from (3,3) to (141,82).
        /// </summary>
        private void DrawBorder(Graphics graphics, Color color, float gap, float radius)
        {
            RectangleF rect = new RectangleF(gap, gap, (this.Width - 1) - (2f * gap), (this.Height - 1) - (2f * gap));
            if ((rect.Width <= 0f) || (rect.Height <= 0f))
            {
                return;
            }
            using (GraphicsPath path = Helper.GetRoundRectPath(rect, radius))
            using (Pen pen = new Pen(color, 1f))
            {
                graphics.DrawPath(pen, path);
            }
        }

        private void SetRoundCornerPath()
        {
            if ((this.Width <= 0) || (this.Height <= 0))
            {
                return;
            }
            RectangleF bounds = new Rectangle(0, 0, this.Width, this.Height);
            using (GraphicsPath path = Helper.GetRoundRectPath(bounds, this.m_radiusSetting))
            {
                this.Region = new Region(path);
            }
        }

        /// <summary>
        /// Corner radii of the panel's clipping region, set corner by corner.
        /// </summary>
        [Category("Appearance")]
        public Helper.RadiusSetting Radiuses
        {
            get
            {
                return this.m_radiusSetting;
            }
            set
            {
                this.m_radiusSetting = (value != null) ? value : new Helper.RadiusSetting();
                this.SetRoundCornerPath();
                this.Invalidate();
            }
        }

        /// <summary>
        /// One radius for all four corners of the clipping region. Setting it replaces Radiuses
        /// with four equal corners, so the designer's later Raduis assignment wins over Radiuses.
        /// </summary>
        [Category("Appearance")]
        public float Raduis
        {
            get
            {
                return this.m_radius;
            }
            set
            {
                this.m_radius = value;
                this.Radiuses = new Helper.RadiusSetting(value, value, value, value);
            }
        }

        [Category("Appearance")]
        public bool OuterBorderEnabled
        {
            get
            {
                return this.m_outerBorderEnabled;
            }
            set
            {
                this.m_outerBorderEnabled = value;
                this.Invalidate();
            }
        }

        [Category("Appearance")]
        public Color OuterBorderColor
        {
            get
            {
                return this.m_outerBorderColor;
            }
            set
            {
                this.m_outerBorderColor = value;
                this.Invalidate();
            }
        }

        /// <summary>
        /// Distance in pixels from the panel edge to the outer border line.
        /// </summary>
        [Category("Appearance")]
        public float OuterBorderGap
        {
            get
            {
                return this.m_outerBorderGap;
            }
            set
            {
                this.m_outerBorderGap = value;
                this.Invalidate();
            }
        }

        [Category("Appearance")]
        public float OuterBorderRadius
        {
            get
            {
                return this.m_outerBorderRadius;
            }
            set
            {
                this.m_outerBorderRadius = value;
                this.Invalidate();
            }
        }

        [Category("Appearance")]
        public bool InnerBorderEnabled
        {
            get
            {
                return this.m_innerBorderEnabled;
            }
            set
            {
                this.m_innerBorderEnabled = value;
                this.Invalidate();
            }
        }

        [Category("Appearance")]
        public Color InnerBorderColor
        {
            get
            {
                return this.m_innerBorderColor;
            }
            set
            {
                this.m_innerBorderColor = value;
                this.Invalidate();
            }
        }

        /// <summary>
        /// Distance in pixels from the panel edge to the inner border line, measured from the edge
        /// like OuterBorderGap, not from the outer border.
        /// </summary>
        [Category("Appearance")]
        public float InnerBorderGap
        {
            get
            {
                return this.m_innerBorderGap;
            }
            set
            {
                this.m_innerBorderGap = value;
                this.Invalidate();
            }
        }

        [Category("Appearance")]
        public float InnerBorderRadius
        {
            get
            {
                return this.m_innerBorderRadius;
            }
            set
            {
                this.m_innerBorderRadius = value;
                this.Invalidate();
            }
        }
    }
}
