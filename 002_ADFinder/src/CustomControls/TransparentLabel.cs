/*
 * A Panel-based label that paints its own string (TextPanel, not Control.Text) straight onto a
 * Graphics from CreateGraphics, with the WS_EX_TRANSPARENT extended style so whatever lies behind
 * the panel shows through. DrawText places the text from TextAlign and RightToLeft and runs both
 * from OnPaint and after each WM_PAINT. Because there is no painted background to erase old text,
 * DrawText keeps a background bitmap, either passed in by a parent or copied from the screen. It
 * paints that bitmap back when the LabelAttributes snapshot shows that the text, font or colour
 * changed. Every Font assignment outside the designer is rescaled by GuiHelper's DPI factor.
 * Setting RightToLeft, Font or TextAlign recreates the window handle.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ADFinder.CustomControls
{
    public class TransparentLabel : System.Windows.Forms.Panel
    {
        /// <summary>
        /// Starts as LinkBehavior.SystemDefault, which neither the setter nor the mouse handlers
        /// react to, so the font stays as set.
        /// </summary>
        private LinkBehavior m_linkBehavior;
        /// <summary>
        /// Mirrors whether the hover handlers are subscribed, letting the setter act only on real
        /// transitions.
        /// </summary>
        private bool m_enableLink;
        private LabelAttributes m_labelAttributes;
        /// <summary>
        /// Pixels behind the label, used to wipe old text; it is set either from a parent-supplied
        /// bitmap or by GetControlBackroundBitmap.
        /// </summary>
        private Bitmap m_backgroundBmp;
        /// <summary>
        /// The only text DrawText measures and draws; Control.Text is not used.
        /// </summary>
        private string m_text;
        private bool m_fontScalePerformed;

        public bool EnableLink
        {
            get { return m_enableLink; }
            // Handlers are added only on a false-to-true change and removed only on true-to-false,
            // so setting true twice does not subscribe twice. The -= with a new delegate works
            // because delegates compare equal by target and method.
            set
            {
                if (value)
                {
                    if (!m_enableLink)
                    {
                        this.MouseEnter += new EventHandler(Control_MouseEnter);
                        this.MouseLeave += new EventHandler(Control_MouseLeave);
                    }
                }
                else if (m_enableLink)
                {
                    this.MouseEnter -= new EventHandler(Control_MouseEnter);
                    this.MouseLeave -= new EventHandler(Control_MouseLeave);
                }
                m_enableLink = value;
            }
        }

        /// <summary>
        /// When false, DrawText skips capturing, restoring and snapshotting the background and just
        /// draws the string over what is already there.
        /// </summary>
        public bool DynamicTextChangeEnabled
        {
            get { return m_DynamicTextChangeEnabled; }
            set
            {
                m_DynamicTextChangeEnabled = value;
            }
        }


        private bool m_DynamicTextChangeEnabled = true;

        /// <summary>
        /// True by default, which makes OnPaintBackground paint nothing at all, leaving the
        /// transparent style to show the parent.
        /// </summary>
        public bool Enable3dBackground
        {
            get { return m_Enable3dBackground; }
            set
            {
                m_Enable3dBackground = value;
            }
        }

        private bool m_Enable3dBackground = true;
        public LinkBehavior LinkBehavior
        {
            get { return m_linkBehavior; }
            // AlwaysUnderline and NeverUnderline rebuild the font at once by adding or clearing
            // the Underline bit. HoverUnderline is left to the mouse handlers. Each assignment
            // goes through the Font override, so it is DPI-rescaled and recreates the handle.
            set
            {
                m_linkBehavior = value;
                switch (m_linkBehavior)
                {
                    case LinkBehavior.AlwaysUnderline:
                        Font = new Font(base.Font.FontFamily, base.Font.Size, base.Font.Style | FontStyle.Underline);
                        break;
                    case LinkBehavior.NeverUnderline:
                        Font = new Font(base.Font.FontFamily, base.Font.Size, base.Font.Style & ~FontStyle.Underline);
                        break;
                }
            }
        }

        // End attributes

        // Begin Constructor
        public TransparentLabel()
            : base()
        {
            TabStop = false;
            MyComponentsInit();

            // Save control values to detect changes.
            m_labelAttributes = new LabelAttributes(this);
        }
        protected void MyComponentsInit()
        {
        }
        /// <summary>
        /// Size of the last allocated background bitmap. The value -1 makes the first
        /// GetControlBackroundBitmap call allocate one.
        /// </summary>
        private int controlWidth = -1;
        private int controlHeight = -1;

        // Begin Event Handlers
        protected void Control_MouseEnter(Object sender, EventArgs e)
        {
            // Enter adds underline and leave removes it, only for an enabled link in
            // HoverUnderline mode; each toggle creates a new Font object.
            if (EnableLink && m_linkBehavior == LinkBehavior.HoverUnderline)
            {
                Font = new Font(base.Font.FontFamily, base.Font.Size, base.Font.Style | FontStyle.Underline);
            }
        }

        protected void Control_MouseLeave(Object sender, EventArgs e)
        {
            if (EnableLink && m_linkBehavior == LinkBehavior.HoverUnderline)
            {
                Font = new Font(base.Font.FontFamily, base.Font.Size, base.Font.Style & ~FontStyle.Underline);
            }
        }

        // End Event Handlers

        // Begin Method Overrides
        protected override CreateParams CreateParams
        {
            get
            {
                CreateParams cp = base.CreateParams;
                // Sets WS_EX_TRANSPARENT so the window does not hide what is painted beneath it.
                cp.ExStyle |= 0x00000020;
                return cp;
            }
        }

        protected override void OnPaintBackground(PaintEventArgs e)
        {
            // With the 3D background enabled nothing is painted here. Otherwise the BackColor
            // rectangle is used only when no BackgroundImage is set; with an image the normal
            // Panel background painting runs.
            if (!m_Enable3dBackground)
            {
                // Check if Panel transparent than do not do anything as OuterPanal/parent that passing the bitmap will erase using that bmp then draw the same
                if (this.BackgroundImage == null)
                {
                    // DrawRectangle strokes only the outline of the clip rectangle with a
                    // one-pixel pen; it does not fill it.
                    using (Pen pen = new Pen(this.BackColor))
                        e.Graphics.DrawRectangle(pen, e.ClipRectangle);
                }
                else
                {
                    base.OnPaintBackground(e);
                }
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            // The supplied e.Graphics is not used; DrawText creates its own Graphics, and passing
            // true means a saved background may be restored rather than recaptured.
            DrawText(true, null);
        }

        #region Custom DoubleBuffer Control
        public void DrawText()
        {
        }

        protected override void WndProc(ref System.Windows.Forms.Message m)
        {
            base.WndProc(ref m);
            // Has to be done after the base WndProc
            const int WM_PAINT = 0xF;
            // Drawing again once the base has finished WM_PAINT puts the text on top of anything
            // the default painting drew.
            if (m.Msg == WM_PAINT)
            {
                DrawText(true, null);
            }
        }
        #endregion

        public void DrawText(bool bEraseBeforeDraw, Bitmap ParentCreatedLabelBackgroundBmp)
        {
            // A hidden label draws nothing and does not refresh its background snapshot.
            if (!this.Visible)
            {
                return;
            }
            try
            {
                using (Graphics controlGraphics = this.CreateGraphics())
                using (SolidBrush brush = new SolidBrush(this.ForeColor))
                {
                    SizeF txtMeasureF = controlGraphics.MeasureString(this.m_text, this.Font);
                    // AutoSize here only adjusts Width to the measured text width, truncated; 57.8
                    // pixels gives a width of 57. The height is never changed.
                    if (this.AutoSize && this.Width != (int)txtMeasureF.Width)
                    {
                        this.Width = (int)txtMeasureF.Width;
                    }

                    float y = 0.0f;
                    // Top alignments keep y at 0. For example, with Height 20 and a text height of
                    // 13, Middle gives y = 3.5 and Bottom gives y = 7.
                    switch (this.textAlign)
                    {
                        case ContentAlignment.MiddleLeft:
                        case ContentAlignment.MiddleCenter:
                        case ContentAlignment.MiddleRight:
                            y = (this.Height - txtMeasureF.Height) / 2.0f;
                            break;
                        case ContentAlignment.BottomLeft:
                        case ContentAlignment.BottomCenter:
                        case ContentAlignment.BottomRight:
                            y = this.Height - txtMeasureF.Height;
                            break;
                    }

                    // Edit Fix center allignment in backshwards language
                    float x = -1;
                    // Centre alignments use (Width - textWidth) / 2, so 100 and 60 give x = 20.
                    // Left and Right swap under RightToLeft.Yes: Left then hugs the right edge (x
                    // = Width - textWidth), and Right uses x = -1.
                    switch (this.textAlign)
                    {
                        case ContentAlignment.TopLeft:
                        case ContentAlignment.MiddleLeft:
                        case ContentAlignment.BottomLeft:
                            if (RightToLeft == RightToLeft.Yes)
                            {
                                x = this.Width - txtMeasureF.Width;
                            }
                            else
                            {
                                x = -1;
                            }
                            break;
                        case ContentAlignment.TopCenter:
                        case ContentAlignment.MiddleCenter:
                        case ContentAlignment.BottomCenter:
                            x = (this.Width - txtMeasureF.Width) / 2.0f;
                            break;
                        case ContentAlignment.TopRight:
                        case ContentAlignment.MiddleRight:
                        case ContentAlignment.BottomRight:
                            if (RightToLeft == RightToLeft.Yes)
                            {
                                x = -1;
                            }
                            else
                            {
                                x = this.Width - txtMeasureF.Width;
                            }
                            break;
                    }

                    // OnPaint and WndProc both pass true, so the background bitmap is only
                    // captured when a caller passes false; until then nothing is erased.
                    if (m_DynamicTextChangeEnabled == true)
                    {
                        if ((bEraseBeforeDraw == true))
                        {   // Parent has the bmp that it drew. no need to same again.
                            if ((this.m_backgroundBmp != null))
                            {    // Using the saved bmp prev. drawn clears out the text cleanly
                                // Restoring happens only when text, font or colour differ from the
                                // last snapshot, so plain repaints do not flicker the background.
                                if (m_labelAttributes.isChange())
                                {
                                    controlGraphics.DrawImage(m_backgroundBmp, 0, 0, m_backgroundBmp.Width, m_backgroundBmp.Height);
                                }
                            }
                        }
                        else
                        {
                            // The input param bmp; basically parent passes in this case; and clears the label first;
                            if ((ParentCreatedLabelBackgroundBmp != null))
                            {
                                this.m_backgroundBmp = ParentCreatedLabelBackgroundBmp;
                            }
                            else
                            {
                                // With no parent bitmap, the pixels currently on screen under the
                                // label are copied, so whatever is visible there at that moment
                                // becomes the background.
                                this.m_backgroundBmp = GetControlBackroundBitmap(this);
                            }
                        }
                        // The snapshot is taken before drawing, so the next call compares against
                        // the values used for this draw.
                        m_labelAttributes.Store();
                    }
                    // The string is always drawn last, over any background just restored.
                    controlGraphics.DrawString(this.m_text, this.Font, brush, x, y);

                    controlGraphics.Dispose();
                }
            }
            catch (Exception err)
            {
                // Every exception from drawing is logged and swallowed, so a failed paint leaves
                // the label as it was without reaching the caller.
                AppLogger.LogMsgErr0("TransparentLabel.cs: DrawText():  Occurred Typically when User account is switched or Logged off   Exception:" + err.Message.ToString());
            }
        }

        // Get the screen bitmap for drawing Text background.
        private Bitmap GetControlBackroundBitmap(Control control)
        {
            Rectangle wndControlRect = new Rectangle(0, 0, this.Width, this.Height);

            // Converts the label's client rectangle to screen coordinates, which CopyFromScreen
            // needs.
            Rectangle wndScreenRect = control.RectangleToScreen(wndControlRect);
            // A new bitmap is allocated only when the size differs from the cached one; otherwise
            // the same bitmap is reused and overwritten.
            if (wndControlRect.Width != controlWidth || wndControlRect.Height != controlHeight)
            {
                m_backgroundBmp = new Bitmap(wndControlRect.Width, wndControlRect.Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
                controlWidth = wndControlRect.Width;
                controlHeight = wndControlRect.Height;
            }
            using (Graphics gr = Graphics.FromImage(m_backgroundBmp))
            {
                // Copies the whole screen area under the label into the bitmap at (0,0), sized to
                // the label.
                gr.CopyFromScreen(wndScreenRect.X, wndScreenRect.Y, 0, 0, new Size(wndScreenRect.Width, wndScreenRect.Height));
            }
            return m_backgroundBmp;
        }


        /// <summary>
        /// Assigning new text does not repaint; the change shows on the next paint, when the
        /// snapshot detects it.
        /// </summary>
        public string TextPanel
        {
            get
            {
                return this.m_text;
            }
            set
            {
                this.m_text = value;
            }
        }


        public override RightToLeft RightToLeft
        {
            get
            {
                return base.RightToLeft;
            }
            set
            {
                // The handle is recreated so the window repaints and DrawText recomputes x with
                // the new direction.
                base.RightToLeft = value;
                this.RecreateHandle();
            }
        }


        public override Font Font
        {
            get
            {
                return base.Font;
            }
            set
            {
                // ScaleFontSize may assign Font again, re-entering this setter. On that second
                // pass the stored factor already equals the current one, so no further font is set
                // and the recursion stops after one level.
                base.Font = value;
                if (this.DesignMode == false)
                {
                    AppLogger.LogMsgInfo3("Boot seq: TransparentLabel Font #2");
                    ScaleFontSize();
                    this.RecreateHandle();
                }
            }

        }

        ContentAlignment textAlign = ContentAlignment.TopLeft;
        public ContentAlignment TextAlign
        {
            get
            {
                return textAlign;
            }
            set
            {
                textAlign = value;
                this.RecreateHandle();
            }
        }

        float m_lastFontScaleFactor = -1;
        float m_originalFontSize = -1;
        /// <summary>
        /// Applies GuiHelper's factor to the size recorded on the first call, so scaling never
        /// compounds. For example, a 9pt original at DpiX 96 becomes 9 × 125/96 ≈ 11.72pt.
        /// </summary>
        private void ScaleFontSize()
        {
            AppLogger.LogMsgInfo3("Boot seq: ScaleFontSize #1");
            float curScreenFontScale;
            curScreenFontScale = ADFinder.Utils.GuiHelper.GetFontSizeScaleFactor(this);
            AppLogger.LogMsgInfo3("Boot seq: ScaleFontSize #2");

            // The value -1 marks "not yet recorded"; only the first font's size is ever stored as
            // the base.
            if (m_originalFontSize == -1)
            {
                AppLogger.LogMsgInfo3("Boot seq: ScaleFontSize #3");
                m_originalFontSize = this.Font.Size;
            }
            // A new font is built only when the factor changes. Once it has been applied, later
            // Font assignments keep the size they are given until the DPI-derived factor changes
            // again.
            if (m_lastFontScaleFactor != curScreenFontScale)
            {
                AppLogger.LogMsgInfo3("Boot seq: ScaleFontSize #4");
                m_lastFontScaleFactor = curScreenFontScale;
                if ((curScreenFontScale != 1))
                {
                    AppLogger.LogMsgInfo3("Boot seq: ScaleFontSize #6");
                    // The size is given in points, independent of the incoming font's unit.
                    this.Font = new Font(this.Font.FontFamily, m_originalFontSize * curScreenFontScale, this.Font.Style, GraphicsUnit.Point);
                }
            }
            AppLogger.LogMsgInfo3("Boot seq: ScaleFontSize #5");
        }

        // End Method Overrides

        // Begin Support Classes
        internal class LabelAttributes  // mini class to henance text drawing by clipping paint
        {
            public LabelAttributes(TransparentLabel control)
            {
                this.m_control = control;
            }

            /// <summary>
            /// Records the current text, font and fore colour for the next isChange comparison.
            /// </summary>
            public void Store()
            {
                lastText = m_control.m_text;
                lastFont = m_control.Font;
                lastForeColor = m_control.ForeColor;
            }

            /// <summary>
            /// Text is compared by value and ForeColor as a Color struct. Font is compared by
            /// reference, so any newly created Font counts as a change even if its settings are
            /// equal.
            /// </summary>
            public bool isChange()
            {
                return (
                    lastText != m_control.m_text ||
                    lastForeColor != m_control.ForeColor ||
                    lastFont != m_control.Font
                    );
            }

            /// <summary>
            /// Before the first Store the snapshot holds empty text, a null font and the default
            /// colour, so the first comparison reports a change for any label with a font.
            /// </summary>
            private string lastText = string.Empty;
            private Font lastFont;
            private Color lastForeColor;
            private TransparentLabel m_control;
        }
        // End Support Classes
    } // End class

} // End namespace
