using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using ADFinder.Properties;
using ADFinder.CustomControls;
using ADFinder.Utils;
using EnhancedControls;

namespace ADFinder
{
	/// <summary>
	/// GradientPanel class
	/// </summary>
	class GradientPanel : Panel
	{
		#region member properties
		private Color m_StartColor = Color.LightBlue;
		private Color m_EndColor = Color.LightBlue;
		private float m_SwitchPointPercent = 100;
		private bool m_GlassStyleEnabled = false;
		private bool m_GlassGlowenabled = false;
		private Color m_glassGlowColor = Color.LightBlue;
		private Bitmap m_backgroundBmp;
		private Graphics m_backgroundImageGraphics;
		#endregion

		private GlassRectangle gRect;
		private int controlWidth = -1;
		private int controlHeight = -1;
		/// <summary>
		/// GradientPanel: cunstructor
		/// </summary>
		public GradientPanel()
		{
		}

		#region properties
		/// <summary>
		/// property for GlassStyle = enabled or disabled
		/// </summary>
		public bool GlassStyleEnabled
		{
			set { m_GlassStyleEnabled = value; }
			get { return m_GlassStyleEnabled; }
		}
		/// <summary>
		/// property for GlassGlow = enabled or disabled
		/// </summary>
		public bool GlassGlowEnabled
		{
			set { m_GlassGlowenabled = value; }
			get { return m_GlassGlowenabled; }
		}
		/// <summary>
		/// property for GlassGlow = color
		/// </summary>
		public Color GlassGlowColor
		{
			get { return m_glassGlowColor; }
			set { m_glassGlowColor = value; }
		}
		#endregion


		/// <summary>
		/// Set start color, stop color and switch point percentage.
		/// </summary>
		/// <param name="startColor">start color</param>
		/// <param name="endColor">stop color</param>
		/// <param name="switchPointPercent">switch point percentage</param>
		public void SetColors(Color startColor, Color endColor, float switchPointPercent)
		{
			m_StartColor = startColor;
			m_EndColor = endColor;
			m_SwitchPointPercent = switchPointPercent;
		}

		//--------------------------------------------------------------------------------
		/// <summary>
		/// Disable background gradient drawing
		/// </summary>
		/// <param name="e"></param>
		protected override void OnPaintBackground(PaintEventArgs e)
		{
			// do not call base.OnPaintBackground(e) to disable background gradient drawing
			if (DesignMode)
				base.OnPaintBackground(e);
		}

		/// <summary>
		/// Create bitmap for this control.
		/// </summary>
		/// <param name="control"></param>
		/// <returns></returns>
		private Graphics CreateControlBackgroundBitmap(Control control)
		{
			m_backgroundBmp = new Bitmap(ClientRectangle.Width, ClientRectangle.Height, PixelFormat.Format32bppArgb);
			m_backgroundImageGraphics = Graphics.FromImage(m_backgroundBmp);
			return m_backgroundImageGraphics;
		}
        /// <summary>
        /// Copy background from screen.
        /// This is used to save the current bitmap for any drawing algorithms.
        /// </summary>
        /// <param name="control"></param>
        /// <returns></returns>
		private Graphics CopyControlBgBitmapFromScreen(Control control)
		{
			// The size is checked against the cached width and height, so the bitmap is only
			// recreated when the client area changes size.
			Rectangle controlClientRect = new Rectangle(0, 0, ClientRectangle.Width, ClientRectangle.Height);
			Rectangle controlScreenRect = control.RectangleToScreen(controlClientRect);
			if (controlClientRect.Width != controlWidth || controlClientRect.Height != controlHeight)
			{
				m_backgroundBmp = new Bitmap(ClientRectangle.Width, ClientRectangle.Height, PixelFormat.Format32bppArgb);
				controlWidth = controlClientRect.Width;
				controlHeight = controlClientRect.Height;
			}

			// A second Graphics is opened on the same bitmap; the one in the using block is
			// disposed, while m_backgroundImageGraphics is returned to the caller.
			m_backgroundImageGraphics = Graphics.FromImage(m_backgroundBmp);
			Graphics graphics = Graphics.FromImage(m_backgroundBmp);

			using (graphics)
				graphics.CopyFromScreen(
						controlScreenRect.X,
						controlScreenRect.Y,
						0,
						0,
						new Size(controlScreenRect.Width, controlScreenRect.Height));
			return m_backgroundImageGraphics;
		}
        /// <summary>
        /// Make a new Bitmap from an existing one.
        /// </summary>
        /// <param name="srcBitmap"></param>
        /// <param name="section"></param>
        /// <returns></returns>
		public Bitmap CopyFromImage(Bitmap srcBitmap, Rectangle section)
		{

			Bitmap bmp = new Bitmap(section.Width, section.Height);
			Graphics g = Graphics.FromImage(bmp);
			// Only section is copied, drawn at 0,0; for example a 94x23 section at (200,195) gives
			// a 94x23 bitmap.
			g.DrawImage(srcBitmap, 0, 0, section, GraphicsUnit.Pixel);
			g.Dispose();
			return bmp;
		}


		/// <summary>
		/// Glass Style requires that we paint the control on an image in memory
		/// and then paint the image to the screen. Since we cannot paint
		/// this control until its OnPaint() event has ended, we have to draw
		/// the image on the programmed image after this event has ended.
		/// </summary>
		private void DrawGlassOnPaint(Control control, Graphics imageGraphics)
		{
			// The GlassRectangle is created once and reused, and its size and colors are refreshed
			// on each paint.
			if (gRect == null)
				gRect = new GlassRectangle();
			gRect.Size = this.Size;
			gRect.Location = new Point(0, 0);
			gRect.BackColor = m_StartColor;
			gRect.GlowColor = m_glassGlowColor;
			gRect.EnableGlow = m_GlassGlowenabled;
			gRect.DrawOnPaint(this, imageGraphics);
		}

		/// <summary>
		/// Handles the paint event.
		/// </summary>
		/// <param name="e">paint event arguments.</param>
		protected override void OnPaint(PaintEventArgs e)
		{
			// A fresh bitmap the size of the client area is made on every paint and disposed at
			// the end of this method, so nothing persists between paints.
			Graphics controlGraphics = CreateControlBackgroundBitmap(this);
			RectangleF rect;
			
			if (m_GlassStyleEnabled)
				DrawGlassOnPaint(this, controlGraphics);
			else
			{
				// The rectangle uses the full control size, not the client size, so with a border
				// the gradient can run past the bitmap edges and be clipped.
				rect = new Rectangle(0, 0, this.Width, this.Height);
				DrawLinear3DGradientVerticalRect(this,
							controlGraphics,
							m_StartColor,
							m_EndColor,
							rect,
							m_SwitchPointPercent);
			}

			// repaints the screen
			e.Graphics.DrawImage(
				 m_backgroundBmp,
				 0,
				 0,
				 m_backgroundBmp.Width,
				 m_backgroundBmp.Height);

			// "redraws" all transparent labels
			foreach (Control c in this.Controls)
			{
				if (c is TransparentLabel)
				{
					TransparentLabel lbl = (TransparentLabel)c;
                    Bitmap rectBmp = null;

					// copies to bitmap the background under labels once and update them
					if (lbl.DynamicTextChangeEnabled)
					{
						Rectangle r = new Rectangle(c.Location.X, c.Location.Y, c.Width, c.Height);
						// The copy is a new bitmap that outlives m_backgroundBmp, which is
						// disposed below.
						rectBmp = CopyFromImage(m_backgroundBmp, r);
					}

					lbl.DrawText(false, rectBmp);
				}
                else if (c is TransparentImage)
                {
                    TransparentImage tImg = c as TransparentImage;
                    tImg.Refresh();
                }
			}

			// Both the bitmap and its Graphics are disposed, so m_backgroundBmp must not be used
			// once OnPaint returns.
			m_backgroundImageGraphics.Dispose();
			m_backgroundBmp.Dispose();
		}

		/// <summary>
		/// Draws a vertical linear slope gradient with 3D effect (wee need two gradients)
		/// </summary>
		/// <param name="control">control we are in.</param>
		/// <param name="controlGraphics">graphics object to paint to.</param>
		/// <param name="startColor">start color.</param>
		/// <param name="endColor">stop color.</param>
		/// <param name="r">RectangleF to paint.</param>
		private void DrawLinear3DGradientVerticalRect(Control control,
													Graphics controlGraphics,
													Color startColor,
													Color endColor,
													RectangleF r,
													float switchPointPercent)
		{
			// here we need to verify the switch point : 3D
			float fSwitchPoint = r.Height * switchPointPercent / 100;
			float height1 = fSwitchPoint;
			float y = r.Y + height1;
			float height2 = r.Height - height1;

			// header part
			RectangleF r1 = new RectangleF(r.X, r.Y, r.Width, height1);
			r.Height = height1;

			GuiHelper.DrawLinearGradientVerticalRect(control,
				controlGraphics,
				startColor,
				endColor,
				r1);

			// At 100 percent the second band has zero height and is skipped, so only the
			// start-to-end gradient is drawn.
			if (height2 > 0)
			{
				// footer part
				RectangleF r2 = new RectangleF(r.X, y, r.Width, height2);
				r.Height = height2;
				r.Y = y;
				// The colors are swapped, so the lower band runs back from the end color to the
				// start color and the two bands meet at the end color.
				GuiHelper.DrawLinearGradientVerticalRect(control,
					controlGraphics,
					endColor,
					startColor,
					r2);
			}
		}
	}
}
