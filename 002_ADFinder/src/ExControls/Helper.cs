namespace ExControls
{
    using System;
    using System.Drawing;
    using System.Drawing.Drawing2D;

    /// <summary>
    /// Drawing helpers shared by the rounded controls in this namespace.
    /// </summary>
    public static class Helper
    {
        /// <summary>
        /// Builds a closed rectangle path whose four corners all use the same radius. A radius of
        /// zero or less gives square corners.
        /// </summary>
        public static GraphicsPath GetRoundRectPath(RectangleF rect, float radius)
        {
            return GetRoundRectPath(rect, new RadiusSetting(radius, radius, radius, radius));
        }

        /// <summary>
        /// Builds a closed rectangle path with a separate radius for each corner, running clockwise
        /// from the top-left corner. A radius of zero or less gives a square corner, and each radius
        /// is limited to half the shorter side so neighbouring arcs never overlap. For example, a
        /// 40x20 rectangle with radius 15 is drawn with radius 10.
        /// </summary>
        public static GraphicsPath GetRoundRectPath(RectangleF rect, RadiusSetting radiuses)
        {
            GraphicsPath path = new GraphicsPath();
            if ((rect.Width <= 0f) || (rect.Height <= 0f))
            {
                path.AddRectangle(rect);
                return path;
            }
            if (radiuses == null)
            {
                radiuses = new RadiusSetting();
            }
            float maxRadius = Math.Min(rect.Width, rect.Height) / 2f;
            float topLeft = ClampRadius(radiuses.TopLeft, maxRadius);
            float topRight = ClampRadius(radiuses.TopRight, maxRadius);
            float botRight = ClampRadius(radiuses.BotRight, maxRadius);
            float botLeft = ClampRadius(radiuses.BotLeft, maxRadius);

            // Each side is added as a line from the end of one corner to the start of the next,
            // so a corner with radius zero is simply the point where its two sides meet.
            path.StartFigure();
            path.AddLine(rect.Left + topLeft, rect.Top, rect.Right - topRight, rect.Top);
            AddArc(path, rect.Right - (2f * topRight), rect.Top, topRight, 270f);
            path.AddLine(rect.Right, rect.Top + topRight, rect.Right, rect.Bottom - botRight);
            AddArc(path, rect.Right - (2f * botRight), rect.Bottom - (2f * botRight), botRight, 0f);
            path.AddLine(rect.Right - botRight, rect.Bottom, rect.Left + botLeft, rect.Bottom);
            AddArc(path, rect.Left, rect.Bottom - (2f * botLeft), botLeft, 90f);
            path.AddLine(rect.Left, rect.Bottom - botLeft, rect.Left, rect.Top + topLeft);
            AddArc(path, rect.Left, rect.Top, topLeft, 180f);
            path.CloseFigure();
            return path;
        }

        /// <summary>
        /// Adds a quarter arc whose bounding square starts at x,y; nothing is added for a square
        /// corner.
        /// </summary>
        private static void AddArc(GraphicsPath path, float x, float y, float radius, float startAngle)
        {
            if (radius > 0f)
            {
                path.AddArc(x, y, 2f * radius, 2f * radius, startAngle, 90f);
            }
        }

        private static float ClampRadius(float radius, float maxRadius)
        {
            if (radius <= 0f)
            {
                return 0f;
            }
            return Math.Min(radius, maxRadius);
        }

        /// <summary>
        /// Corner radii in pixels. The parameterless constructor gives square corners, and each
        /// corner can then be set on its own, as the designer code does.
        /// </summary>
        public class RadiusSetting
        {
            private float m_topLeft;
            private float m_topRight;
            private float m_botLeft;
            private float m_botRight;

            public RadiusSetting()
            {
            }

            public RadiusSetting(float topLeft, float topRight, float botLeft, float botRight)
            {
                this.m_topLeft = topLeft;
                this.m_topRight = topRight;
                this.m_botLeft = botLeft;
                this.m_botRight = botRight;
            }

            public float TopLeft
            {
                get
                {
                    return this.m_topLeft;
                }
                set
                {
                    this.m_topLeft = value;
                }
            }

            public float TopRight
            {
                get
                {
                    return this.m_topRight;
                }
                set
                {
                    this.m_topRight = value;
                }
            }

            public float BotLeft
            {
                get
                {
                    return this.m_botLeft;
                }
                set
                {
                    this.m_botLeft = value;
                }
            }

            public float BotRight
            {
                get
                {
                    return this.m_botRight;
                }
                set
                {
                    this.m_botRight = value;
                }
            }
        }
    }
}
