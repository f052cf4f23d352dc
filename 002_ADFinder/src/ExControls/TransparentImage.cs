namespace EnhancedControls
{
    using System;
    using System.ComponentModel;
    using System.Drawing;
    using System.Windows.Forms;

    /// <summary>
    /// Shows an image over whatever its parent has drawn behind it. Like TransparentLabel it uses
    /// WS_EX_TRANSPARENT and paints no background, so the transparent parts of the image show the
    /// parent. A parent that paints its own background, such as GradientPanel, calls Refresh on
    /// this control after each of its paints so the image is drawn again on top.
    /// </summary>
    public class TransparentImage : Control
    {
        private const int WS_EX_TRANSPARENT = 0x20;
        private Image m_image;

        public TransparentImage()
        {
            this.TabStop = false;
            // The control is not double buffered: a buffer would start opaque and hide the parent.
            this.SetStyle(ControlStyles.OptimizedDoubleBuffer | ControlStyles.DoubleBuffer, false);
            this.SetStyle(ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
        }

        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                cp.ExStyle |= WS_EX_TRANSPARENT;
                return cp;
            }
        }

        /// <summary>
        /// The background is left to the parent, so nothing is erased here.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            if (this.DesignMode)
            {
                base.OnPaintBackground(e);
            }
        }

        /// <summary>
        /// Draws the image scaled to fit the client area with its proportions kept, centred. For
        /// example, a 64x32 image in a 40x40 control is drawn 40x20 at (0,10). Images smaller than
        /// the control are drawn at their own size.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            if ((this.m_image != null) && (this.ClientSize.Width > 0) && (this.ClientSize.Height > 0))
            {
                Size clientSize = this.ClientSize;
                float scale = Math.Min(1f, Math.Min((float) clientSize.Width / this.m_image.Width, (float) clientSize.Height / this.m_image.Height));
                float width = this.m_image.Width * scale;
                float height = this.m_image.Height * scale;
                RectangleF dest = new RectangleF((clientSize.Width - width) / 2f, (clientSize.Height - height) / 2f, width, height);
                e.Graphics.DrawImage(this.m_image, dest);
            }
            base.OnPaint(e);
        }

        /// <summary>
        /// The image to show. Changing it asks the parent to repaint the area under this control,
        /// so the old image is cleared before the new one is drawn.
        /// </summary>
        [Category("Appearance")]
        public Image Image
        {
            get
            {
                return this.m_image;
            }
            set
            {
                this.m_image = value;
                if (this.Parent != null)
                {
                    this.Parent.Invalidate(this.Bounds, true);
                }
                else
                {
                    this.Invalidate();
                }
            }
        }
    }
}
