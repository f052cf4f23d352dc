namespace EnhancedGlassButton
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Drawing.Drawing2D;
    using System.Windows.Forms;
    using ExControls;

    /// <summary>
    /// Rounded button with a glass look: a BackColor body, a white shine over the upper half and
    /// a GlowColor glow from the bottom edge while the mouse is over it. The text uses
    /// ForeColorActive while the mouse is over the button and ForeColorDeActive otherwise, or
    /// ForeColor while ForeColorDeActive is left empty. It stays a Button, so Click, DialogResult
    /// and keyboard activation work as usual.
    /// </summary>
    public class GlassButton : Button
    {
        private int m_cornerRadius = 8;
        private Color m_foreColorActive = Color.Navy;
        private Color m_foreColorDeActive = Color.Empty;
        private Color m_glowColor = Color.White;
        private bool m_innerBorderEnable = true;
        private Color m_innerBorderColor = Color.FromArgb(150, Color.White);
        private bool m_outerBorderEnable = true;
        private Color m_outerBorderColor = Color.Black;
        private bool m_paintEventOccurred = false;
        private bool m_isHovered = false;
        private bool m_isPressed = false;

        public GlassButton()
        {
            this.SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            this.BackColor = Color.MidnightBlue;
            this.SetRoundCornerPath();
        }

        protected override void OnSizeChanged(EventArgs e)
        {
            base.OnSizeChanged(e);
            this.SetRoundCornerPath();
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            this.m_isHovered = true;
            this.Invalidate();
            base.OnMouseEnter(e);
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            this.m_isHovered = false;
            this.m_isPressed = false;
            this.Invalidate();
            base.OnMouseLeave(e);
        }

        protected override void OnMouseDown(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                this.m_isPressed = true;
                this.Invalidate();
            }
            base.OnMouseDown(e);
        }

        protected override void OnMouseUp(MouseEventArgs e)
        {
            if (e.Button == MouseButtons.Left)
            {
                this.m_isPressed = false;
                this.Invalidate();
            }
            base.OnMouseUp(e);
        }

        /// <summary>
        /// Paints the whole button. The base paint is not called because it would draw the
        /// standard button over the glass, so handlers of the Paint event are not raised.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            Graphics graphics = e.Graphics;
            graphics.SmoothingMode = SmoothingMode.AntiAlias;
            // The clipping region gives the rounded shape, so the corners are cleared with the
            // button's own colour, which the smoothed edge of the body then blends into.
            if (this.BackColor.A == 255)
            {
                graphics.Clear(this.BackColor);
            }
            // The far edges are pulled in by one pixel so the outline stays inside the control.
            RectangleF rect = new RectangleF(0f, 0f, this.Width - 1, this.Height - 1);
            if ((rect.Width > 0f) && (rect.Height > 0f))
            {
                this.DrawBody(graphics, rect);
                this.DrawGlowAndShine(graphics, rect);
                this.DrawBorders(graphics, rect);
            }
            this.DrawButtonText(graphics);
            if (this.Focused && this.ShowFocusCues && (this.Width > 8) && (this.Height > 8))
            {
                ControlPaint.DrawFocusRectangle(graphics, Rectangle.Inflate(this.ClientRectangle, -4, -4), this.GetTextColor(), this.BackColor);
            }
            this.m_paintEventOccurred = true;
        }

        private void DrawBody(Graphics graphics, RectangleF rect)
        {
            // A pressed button is drawn darker so the press is visible.
            Color body = this.m_isPressed ? ControlPaint.Dark(this.BackColor, 0.1f) : this.BackColor;
            using (GraphicsPath path = Helper.GetRoundRectPath(rect, this.m_cornerRadius))
            using (SolidBrush brush = new SolidBrush(body))
            {
                graphics.FillPath(brush, path);
            }
        }

        /// <summary>
        /// The glow, shown only while the mouse is over an enabled button, is a GlowColor wash that
        /// grows stronger towards the bottom edge, plus an ellipse centred on that edge fading to
        /// transparent. The shine fills the upper half with white fading from half-opaque to
        /// faint, keeping the top corners rounded.
        /// </summary>
        private void DrawGlowAndShine(Graphics graphics, RectangleF rect)
        {
            using (GraphicsPath bodyPath = Helper.GetRoundRectPath(rect, this.m_cornerRadius))
            {
                Region oldClip = graphics.Clip;
                graphics.SetClip(bodyPath, CombineMode.Intersect);
                if (this.m_isHovered && this.Enabled)
                {
                    // A wash that brightens towards the bottom keeps ForeColorActive readable
                    // over the whole button, and the ellipse adds the bright spot at the bottom
                    // centre.
                    int washAlpha = this.m_isPressed ? 150 : 200;
                    using (LinearGradientBrush washBrush = new LinearGradientBrush(new RectangleF(rect.X, rect.Y - 1f, rect.Width, rect.Height + 2f), Color.FromArgb(washAlpha / 4, this.m_glowColor), Color.FromArgb(washAlpha, this.m_glowColor), LinearGradientMode.Vertical))
                    {
                        graphics.FillPath(washBrush, bodyPath);
                    }
                    RectangleF glowRect = new RectangleF(rect.X - (rect.Width / 4f), rect.Y, rect.Width * 1.5f, rect.Height * 2f);
                    using (GraphicsPath glowPath = new GraphicsPath())
                    {
                        glowPath.AddEllipse(glowRect);
                        using (PathGradientBrush glowBrush = new PathGradientBrush(glowPath))
                        {
                            glowBrush.CenterPoint = new PointF(rect.X + (rect.Width / 2f), rect.Bottom);
                            glowBrush.CenterColor = Color.FromArgb(washAlpha, this.m_glowColor);
                            glowBrush.SurroundColors = new Color[] { Color.FromArgb(0, this.m_glowColor) };
                            graphics.FillPath(glowBrush, glowPath);
                        }
                    }
                }
                float shineHeight = rect.Height / 2f;
                if (shineHeight >= 1f)
                {
                    RectangleF shineRect = new RectangleF(rect.X, rect.Y, rect.Width, shineHeight);
                    Helper.RadiusSetting shineRadiuses = new Helper.RadiusSetting(this.m_cornerRadius, this.m_cornerRadius, 0f, 0f);
                    using (GraphicsPath shinePath = Helper.GetRoundRectPath(shineRect, shineRadiuses))
                    using (LinearGradientBrush shineBrush = new LinearGradientBrush(new RectangleF(shineRect.X, shineRect.Y - 1f, shineRect.Width, shineRect.Height + 2f), Color.FromArgb(150, Color.White), Color.FromArgb(30, Color.White), LinearGradientMode.Vertical))
                    {
                        graphics.FillPath(shineBrush, shinePath);
                    }
                }
                graphics.Clip = oldClip;
                oldClip.Dispose();
            }
        }

        /// <summary>
        /// The outer border is an OuterBorderColor outline on the edge; the inner border is an
        /// InnerBorderColor line one pixel inside it.
        /// </summary>
        private void DrawBorders(Graphics graphics, RectangleF rect)
        {
            if (this.m_outerBorderEnable)
            {
                using (GraphicsPath path = Helper.GetRoundRectPath(rect, this.m_cornerRadius))
                using (Pen pen = new Pen(this.m_outerBorderColor, 1f))
                {
                    graphics.DrawPath(pen, path);
                }
            }
            if (this.m_innerBorderEnable)
            {
                RectangleF innerRect = RectangleF.Inflate(rect, -1f, -1f);
                if ((innerRect.Width > 0f) && (innerRect.Height > 0f))
                {
                    using (GraphicsPath path = Helper.GetRoundRectPath(innerRect, Math.Max(0, this.m_cornerRadius - 1)))
                    using (Pen pen = new Pen(this.m_innerBorderColor, 1f))
                    {
                        graphics.DrawPath(pen, path);
                    }
                }
            }
        }

        private void DrawButtonText(Graphics graphics)
        {
            if (string.IsNullOrEmpty(this.Text))
            {
                return;
            }
            TextFormatFlags flags = TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis;
            if (this.RightToLeft == RightToLeft.Yes)
            {
                flags |= TextFormatFlags.RightToLeft;
            }
            if (!this.ShowKeyboardCues)
            {
                flags |= TextFormatFlags.HidePrefix;
            }
            // A pressed button moves its text one pixel down and right.
            Rectangle textRect = this.ClientRectangle;
            if (this.m_isPressed)
            {
                textRect.Offset(1, 1);
            }
            TextRenderer.DrawText(graphics, this.Text, this.Font, textRect, this.GetTextColor(), flags);
        }

        private Color GetTextColor()
        {
            if (!this.Enabled)
            {
                return SystemColors.GrayText;
            }
            if (this.m_isHovered)
            {
                return this.m_foreColorActive;
            }
            return this.m_foreColorDeActive.IsEmpty ? this.ForeColor : this.m_foreColorDeActive;
        }

        private void SetRoundCornerPath()
        {
            if ((this.Width <= 0) || (this.Height <= 0))
            {
                return;
            }
            RectangleF bounds = new Rectangle(0, 0, this.Width, this.Height);
            using (GraphicsPath path = Helper.GetRoundRectPath(bounds, this.m_cornerRadius))
            {
                this.Region = new Region(path);
            }
        }

        /// <summary>
        /// Corner radius in pixels of the button outline and its clipping region.
        /// </summary>
        [Category("Appearance")]
        public int CornerRadius
        {
            get
            {
                return this.m_cornerRadius;
            }
            set
            {
                this.m_cornerRadius = value;
                this.SetRoundCornerPath();
                this.Invalidate();
            }
        }

        /// <summary>
        /// Text colour while the mouse is over the button.
        /// </summary>
        [Category("Appearance")]
        public Color ForeColorActive
        {
            get
            {
                return this.m_foreColorActive;
            }
            set
            {
                this.m_foreColorActive = value;
                this.Invalidate();
            }
        }

        /// <summary>
        /// Text colour while the mouse is not over the button; Color.Empty means ForeColor.
        /// </summary>
        [Category("Appearance")]
        public Color ForeColorDeActive
        {
            get
            {
                return this.m_foreColorDeActive;
            }
            set
            {
                this.m_foreColorDeActive = value;
                this.Invalidate();
            }
        }

        [Category("Appearance")]
        public Color GlowColor
        {
            get
            {
                return this.m_glowColor;
            }
            set
            {
                this.m_glowColor = value;
                this.Invalidate();
            }
        }

        [Category("Appearance")]
        public bool InnerBorderEnable
        {
            get
            {
                return this.m_innerBorderEnable;
            }
            set
            {
                this.m_innerBorderEnable = value;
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

        [Category("Appearance")]
        public bool OuterBorderEnable
        {
            get
            {
                return this.m_outerBorderEnable;
            }
            set
            {
                this.m_outerBorderEnable = value;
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
        /// Becomes true at the end of each paint. A caller can set it to false and check it later
        /// to learn whether the button has painted since.
        /// </summary>
        [Category("Behavior")]
        public bool PaintEventOccurred
        {
            get
            {
                return this.m_paintEventOccurred;
            }
            set
            {
                this.m_paintEventOccurred = value;
            }
        }
    }
}
