/*
 * Gives a Panel subclass one drawing hook with high-quality rendering and text helpers. OnPaint
 * saves the paint Graphics, sets antialiased text and smoothing, and then calls the subclass's
 * OnDraw. Inside OnDraw, the protected DrawText overloads fill in Microsoft Sans Serif at 8.25
 * points, regular style, in black for any argument left out. They then pass the saved Graphics to
 * the static DrawText, which measures the text and draws it inside a rectangle.
 */
using System;
using System.Drawing;
using System.Drawing.Text;
using System.Drawing.Drawing2D;
using System.Windows.Forms;

public abstract class DrawingArea : Panel
{
    #region Protected Fields

    /// <summary>
    /// Set only in OnPaint and valid only while that paint call runs, so the protected DrawText
    /// overloads work only from inside OnDraw.
    /// </summary>
    protected Graphics graphics;

    #endregion

    #region Protected Abstract Methods

    protected abstract void OnDraw();

    #endregion

    #region Constructors

    public DrawingArea()
    {}

    #endregion

    #region Protected Methods

    protected override void OnPaint(PaintEventArgs e)
    {
        graphics 					   = e.Graphics;
        graphics.TextRenderingHint     = TextRenderingHint.AntiAlias;
        graphics.InterpolationMode     = InterpolationMode.HighQualityBilinear;
        graphics.PixelOffsetMode       = PixelOffsetMode.HighQuality;
        graphics.SmoothingMode         = SmoothingMode.HighQuality;

        // Called after the quality settings so that all drawing by the subclass uses them.
        OnDraw();
    }

    #endregion

    #region Protected "DrawText" Overloads

    protected void DrawText(string text, Point position)
    {
        DrawText(graphics, text, "Microsoft Sans Serif", 8.25f, FontStyle.Regular, Brushes.Black, position);
    }

    protected void DrawText(string text, Brush color, Point position)
    {
        DrawText(graphics, text, "Microsoft Sans Serif", 8.25f, FontStyle.Regular, color, position);
    }

    protected void DrawText(string text, FontStyle style, Point position)
    {
        DrawText(graphics, text, "Microsoft Sans Serif", 8.25f, style, Brushes.Black, position);
    }

    protected void DrawText(string text, FontStyle style, Brush color, Point position)
    {
        DrawText(graphics, text, "Microsoft Sans Serif", 8.25f, style, color, position);
    }

    protected void DrawText(string text, float fontSize, FontStyle style, Brush color, Point position)
    {
        DrawText(graphics, text, "Microsoft Sans Serif", fontSize, style, color, position);
    }

    protected void DrawText(string text, string fontFamily, float fontSize, FontStyle style, Brush color, Point position)
    {
        DrawText(graphics, text, fontFamily, fontSize, style, color, position);
    }

    #endregion
    
    /// <summary>
    /// Draw Text in the given font style at a specific position.
    /// </summary>
    public static void DrawText(Graphics graphics, string text, string fontFamily, float fontSize, FontStyle style, Brush color, Point position)
    {
        // The font with which to draw
        Font      font = new Font(fontFamily, fontSize, style);
        							
        // Measuring with the same font gives the box the text needs. It is rounded up, so a size
        // of 41.3 by 13.2 becomes 42 by 14 and the text is not clipped.
        SizeF     stringSize = graphics.MeasureString(text, font);
        int       width      = (int) Math.Ceiling(stringSize.Width);
        int       height     = (int) Math.Ceiling(stringSize.Height);
        Size      size       = new Size(width, height);
        Rectangle rectangle  = new Rectangle(position, size);
        
        // Each call creates a new Font, released once the text is drawn.
        graphics.DrawString(text, font, color, rectangle);
        font.Dispose();
    }
}
