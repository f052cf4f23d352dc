namespace EnhancedControls
{
    using System;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Windows.Forms;

    /// <summary>
    /// Paints a glass-look rectangle onto a Graphics supplied by its owner: a BackColor fill, a
    /// white shine over the upper half and, when enabled, a soft glow rising from the bottom edge.
    /// It is not a control; the owner sets Location and Size and calls DrawOnPaint from its own
    /// paint code, so one instance can be reused for every paint.
    /// </summary>
    public class GlassRectangle
    {
        private Point m_location = new Point(0, 0);
        private Size m_size = new Size(0, 0);
        private Color m_backColor = Color.Navy;
        private Color m_glowColor = Color.White;
        private bool m_enableGlow = false;

        public GlassRectangle()
        {
        }

        /// <summary>
        /// Paints the rectangle given by Location and Size. When graphics is null a Graphics is
        /// created on control and disposed afterwards; otherwise the caller's Graphics is used and
        /// left open.
        /// </summary>
        public void DrawOnPaint(Control control, Graphics graphics)
        {
            Rectangle rect = new Rectangle(this.m_location, this.m_size);
            if ((rect.Width <= 0) || (rect.Height <= 0))
            {
                return;
            }
            bool allocGraphics = false;
            if (graphics == null)
            {
                if (control == null)
                {
                    return;
                }
                graphics = control.CreateGraphics();
                allocGraphics = true;
            }
            try
            {
                this.DrawGlass(graphics, rect);
            }
            finally
            {
                if (allocGraphics)
                {
                    graphics.Dispose();
                }
            }
        }

        private void DrawGlass(Graphics graphics, Rectangle rect)
        {
            SmoothingMode oldSmoothing = graphics.SmoothingMode;
            graphics.SmoothingMode = SmoothingMode.AntiAlias;

            // Base colour, slightly darker towards the bottom so the shine stands out.
            using (LinearGradientBrush baseBrush = new LinearGradientBrush(rect, this.m_backColor, ControlPaint.Dark(this.m_backColor, 0.1f), LinearGradientMode.Vertical))
            {
                graphics.FillRectangle(baseBrush, rect);
            }

            // The glow is an ellipse centred on the bottom edge, twice as wide as the rectangle,
            // fading from the glow colour at its centre to fully transparent at its rim.
            if (this.m_enableGlow)
            {
                RectangleF glowRect = new RectangleF(rect.X - (rect.Width / 2f), rect.Y + (rect.Height / 2f), rect.Width * 2f, rect.Height);
                using (GraphicsPath glowPath = new GraphicsPath())
                {
                    glowPath.AddEllipse(glowRect);
                    using (PathGradientBrush glowBrush = new PathGradientBrush(glowPath))
                    {
                        glowBrush.CenterPoint = new PointF(rect.X + (rect.Width / 2f), rect.Bottom);
                        glowBrush.CenterColor = Color.FromArgb(160, this.m_glowColor);
                        glowBrush.SurroundColors = new Color[] { Color.FromArgb(0, this.m_glowColor) };
                        Region oldClip = graphics.Clip;
                        graphics.SetClip(rect, CombineMode.Intersect);
                        graphics.FillPath(glowBrush, glowPath);
                        graphics.Clip = oldClip;
                        oldClip.Dispose();
                    }
                }
            }

            // The shine covers the upper half, from half-opaque white at the top edge to a faint
            // white at the middle, where it ends in a hard edge like a glass reflection.
            int shineHeight = rect.Height / 2;
            if (shineHeight > 0)
            {
                Rectangle shineRect = new Rectangle(rect.X, rect.Y, rect.Width, shineHeight);
                using (LinearGradientBrush shineBrush = new LinearGradientBrush(shineRect, Color.FromArgb(150, Color.White), Color.FromArgb(40, Color.White), LinearGradientMode.Vertical))
                {
                    graphics.FillRectangle(shineBrush, shineRect);
                }
            }

            graphics.SmoothingMode = oldSmoothing;
        }

        public Point Location
        {
            get
            {
                return this.m_location;
            }
            set
            {
                this.m_location = value;
            }
        }

        public Size Size
        {
            get
            {
                return this.m_size;
            }
            set
            {
                this.m_size = value;
            }
        }

        public Color BackColor
        {
            get
            {
                return this.m_backColor;
            }
            set
            {
                this.m_backColor = value;
            }
        }

        public Color GlowColor
        {
            get
            {
                return this.m_glowColor;
            }
            set
            {
                this.m_glowColor = value;
            }
        }

        public bool EnableGlow
        {
            get
            {
                return this.m_enableGlow;
            }
            set
            {
                this.m_enableGlow = value;
            }
        }
    }
}
