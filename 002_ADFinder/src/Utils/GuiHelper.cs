/*
 * Static helpers for the app's forms and controls. They place a form on the primary working area
 * or beside a parent, test whether a rectangle lies near the virtual screen, fill vertical
 * gradients, and query DPI. GetFontSizeScaleFactor turns a control's horizontal DPI into the font
 * multiplier that TransparentLabel applies, and it logs the DPI once per process through the
 * shared bLogdone flag. Redraw can be switched off and on with WM_SETREDRAW, either through
 * SendMessage (SuspendDrawing/ResumeDrawing) or the default window procedure (Suspend/Resume).
 * Each off call needs its matching on call. The rest wrap MoveWindow and SetWindowPos.
 */
namespace ADFinder.Utils
{
    using System;
    using System.Windows.Forms;
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Drawing.Drawing2D;
    using Microsoft.Win32;
    using System.Data;
    using SystemHelper = ADFinder.Utils.SystemHelper;

    internal static class GuiHelper
    {
        /// <summary>
        /// Set after the first DPI log so later scale-factor calls stay silent.
        /// </summary>
        static bool bLogdone = false;
        public enum FormLocationType
        {
            LocTopLeft, LocTopRight, LocBottomLeft, LocBottomRight
        };

        [DllImport("user32.dll", EntryPoint = "SetProcessDPIAware", SetLastError = true)] 
        static extern bool SetProcessDPIAware();

        /// <summary>
        /// Rectangles smaller than 100 in either dimension are always reported as not visible.
        /// </summary>
        const int m_minFormHeight = 100;
        const int m_minFormWidth = 100;

        static Font MySystemFont = null;

        // API to suspend and resume drawing during custom grid table update.
        const int WM_SETREDRAW = 0x000B;
        [DllImport("user32.dll", EntryPoint = "SendMessage")]
        public static extern int SendMessage(
                        IntPtr hWnd,        // handle to destination window 
                        int wMsg,      // message 
                        bool wParam,   // first message parameter 
                        int lParam     // second message parameter 
        );



        [DllImport("user32.dll")]
        private static extern bool MoveWindow(IntPtr Handle, int x, int y, int w, int h, bool repaint);

        [DllImport("user32.dll")]
        static extern bool SetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int X, int Y, int cx, int cy, uint uFlags);
        static readonly IntPtr HWND_TOPMOST = new IntPtr(-1);
        const UInt32 SWP_NOSIZE = 0x0001;
        const UInt32 SWP_NOMOVE = 0x0002;
        const UInt32 SWP_SHOWWINDOW = 0x0040;



        /*
         * SystemInformation.WorkingAreaSystemInformation.WorkingArea
           
               Left -> Specifies the x-coordinate of the upper-left corner of the rectangle.
               Top -> Specifies the y-coordinate of the upper-left corner of the rectangle.
               Right -> Specifies the x-coordinate of the lower-right corner of the rectangle.
               Bottom -> Specifies the y-coordinate of the lower-right corner of the rectangle.
         */

        public static void SetWindowsPreferedLocation(Form parent, FormLocationType formLocation)
        {
            // The working area excludes the taskbar. Every corner except top-left keeps a 2-pixel
            // margin: a 400-wide form in an area whose right edge is 1920 and top is 0 goes to
            // (1518, 2) for LocTopRight.
            System.Drawing.Rectangle skWorkingArea = SystemInformation.WorkingArea;

            switch (formLocation)
            {
                case FormLocationType.LocTopLeft:
                    parent.Location = new System.Drawing.Point(skWorkingArea.Left, skWorkingArea.Top);
                    break;
                case FormLocationType.LocTopRight:
                    parent.Location = new System.Drawing.Point(skWorkingArea.Right - parent.Width - 2, skWorkingArea.Top + 2);
                    break;
                case FormLocationType.LocBottomLeft:
                    parent.Location = new System.Drawing.Point(skWorkingArea.Left + 2, skWorkingArea.Bottom - parent.Height - 2);
                    break;
                case FormLocationType.LocBottomRight:
                    parent.Location = new System.Drawing.Point(skWorkingArea.Right - parent.Width - 2, skWorkingArea.Bottom - parent.Height - 2);
                    break;
            }
        }

        public static System.Drawing.Point GetWindowsPreferedLocation(FormLocationType formLocation, int formHeight, int formWidth)
        {
            // This only computes the point, without the 2-pixel margins of
            // SetWindowsPreferedLocation; any unmatched value falls back to the top-left corner.
            System.Drawing.Rectangle skWorkingArea = SystemInformation.WorkingArea;

            int x_pos = skWorkingArea.Left;
            int y_pos = skWorkingArea.Top;
            switch (formLocation)
            {
                case FormLocationType.LocTopLeft:
                    x_pos = skWorkingArea.Left;
                    y_pos = skWorkingArea.Top;
                    break;
                case FormLocationType.LocTopRight:
                    x_pos = skWorkingArea.Right - formWidth;
                    y_pos = skWorkingArea.Top;
                    break;
                case FormLocationType.LocBottomLeft:
                    x_pos = skWorkingArea.Left;
                    y_pos = skWorkingArea.Bottom - formHeight;
                    break;
                case FormLocationType.LocBottomRight:
                    x_pos = skWorkingArea.Right - formWidth;
                    y_pos = skWorkingArea.Bottom - formHeight;
                    break;
            }
            return (new System.Drawing.Point(x_pos, y_pos));
        }

        public static bool IsRectVisibleInDektopArea(int x, int y, int w, int h)
        {
            if((h < m_minFormHeight) || (w < m_minFormWidth))
            {
                return false;
            }

            // Each test checks one edge on one axis only. The rectangle passes when its top,
            // bottom, left or right edge lies more than 10 pixels inside the virtual screen's span
            // on that axis. For example, with the screen spanning y 0 to 1080, a rectangle at
            // y=200 passes here (190 > 0 and 210 < 1080) whatever its x.
            if (y - 10 > SystemInformation.VirtualScreen.Top)
            {
                if (y + 10 < SystemInformation.VirtualScreen.Bottom)
                {
                    return true;
                }
            }

            if (y + h - 10 > SystemInformation.VirtualScreen.Top)
            {
                if ((y + h + 10) < SystemInformation.VirtualScreen.Bottom)
                {
                    return true;
                }
            }

            if (x - 10 > SystemInformation.VirtualScreen.Left)
            {
                if (x + 10 < SystemInformation.VirtualScreen.Right)
                {
                    return true;
                }
            }

            if (x + w - 10 > SystemInformation.VirtualScreen.Left)
            {
                if ((x + w + 10 < SystemInformation.VirtualScreen.Right) )
                {
                    return true;
                }
            }
            return false;

        }


        public static void PositionChildFormOnParentEdge(Form parent, Control child)
        {
            Point p;
            int height,width,x,y;
            System.Drawing.Rectangle skWorkingArea = Screen.PrimaryScreen.WorkingArea;
            int screenHeight = skWorkingArea.Height;
            int screenWidth = Screen.PrimaryScreen.WorkingArea.Width;

            p = parent.Location;
            height = parent.Height;
            width = parent.Width;
            int childHeight = child.Height;
            int childWidth = child.Width;
            // The child goes 2 pixels left of the parent if it fits there, otherwise 2 pixels
            // right of it. For a parent at (500,100) and a 200-wide child, 300 > 0 gives x = 298
            // and y = 100.
            if (((p.X - childWidth) > 0))
            {
                x = (p.X - childWidth - 2);
                if (p.Y > 0)
                {
                    y = p.Y;
                }
                else
                {
                    // A parent at or above the screen's top edge (Y ≤ 0) gets the child aligned
                    // with its bottom: a height of 400, a child of 300 and Y = -5 give y = 95.
                    y = p.Y + height - childHeight;
                }
            }
            else
            {
                x = (p.X + width + 2);
                if (p.Y > 0)
                {
                    y = p.Y;
                }
                else
                {
                    y = p.Y + height - childHeight;
                }
            }
            child.Location = new Point(x, y);
        }

        public static Color DrawLinearGradientVerticalRect(Control control, Graphics controlGraphics, Color startColor, Color endColor, RectangleF r)
        {
            Color skFinalSeparationColor = Color.White;
            using (LinearGradientBrush lgb = new LinearGradientBrush(r, startColor, endColor, LinearGradientMode.Vertical))
            {
                bool allocDrawGraphic = false;
                Graphics grVar;
                // A caller-supplied Graphics is used as is and not disposed; one created here is
                // disposed after the fill.
                if (controlGraphics != null)
                {
                    grVar = controlGraphics;
                    allocDrawGraphic = false;
                }
                else
                {
                    grVar = control.CreateGraphics();
                    allocDrawGraphic = true;
                }
                grVar.FillRectangle(lgb, r);

                lgb.Dispose();
                if (allocDrawGraphic == true)
                {
                    grVar.Dispose();
                }
            }
            // The returned colour is always White, whatever the gradient colours.
            return skFinalSeparationColor;
        }
        public static void SetAppProcessDPIAware()
        {
            OperatingSystem os = Environment.OSVersion;
            // This skips the call on NT 5.x systems, which predate SetProcessDPIAware, and off
            // Windows, where there is no user32.
            if (os.Platform == PlatformID.Win32NT && !os.VersionString.Contains("Microsoft Windows NT 5"))
            {
                SetProcessDPIAware();
            }
        }
        public static float GetCurrentDPI(Control control)
        {
            float currentDPI = 0;
            using (System.Drawing.Graphics graphics = control.CreateGraphics())
            {
                currentDPI = graphics.DpiX;
            }
            return currentDPI;
        }

        /// <summary>
        /// The factor is 125 divided by the control's horizontal DPI: DpiX 96 gives about 1.302 and
        /// 150 gives about 0.833. Exactly 125 returns 1, which ScaleFontSize treats as "leave the
        /// font alone".
        /// </summary>
        public static float GetFontSizeScaleFactor(Control control)
        {
            float currentDPI = 0;
            using (System.Drawing.Graphics graphics = control.CreateGraphics())
            {
                currentDPI = graphics.DpiX;
            }
            if (bLogdone == false)
            {
                AppLogger.LogMsgInfo0("Screen DPI:" + currentDPI);
                bLogdone = true;
            }
            if (currentDPI != 125)
            {
                return (125 / currentDPI);
            }
            else
            {
                return 1;
            }
        }

        public static bool IsDpiScaling()
        {
            try
            {
                using (RegistryKey key = Registry.CurrentUser.OpenSubKey("Software\\Microsoft\\Windows\\DWM"))
                if (key != null)
                {
                    object o = key.GetValue("UseDpiScaling");
                    // A missing value comes back null, and the cast then throws. That throw, a
                    // non-integer value, or any registry error is caught, and the method returns
                    // false.
                    if ((int)o == 1)
                    {
                        return true;
                    }
                }
            }
            catch
            {
            }
            return false;
        }
        public static Font GetSystemDefaultFont(Control control)
        {
            if (MySystemFont != null)
                return MySystemFont;
            return MySystemFont;
        }

        // utility methods to cntrol windows resize smoothness using suspendLayOut/ResumeLayout
        public static void SuspendDrawing(Control parent)
        {
            // Reading Handle creates the window handle if none exists yet. Redraw stays off until
            // ResumeDrawing is called on the same control.
            SendMessage(parent.Handle, WM_SETREDRAW, false, 0);
        }

        public static void ResumeDrawing(Control parent,bool bInvalidate)
        {
            // Re-enabling redraw does not by itself repaint what was skipped, hence the optional
            // Invalidate.
            SendMessage(parent.Handle, WM_SETREDRAW, true, 0);
            if (bInvalidate == true)
            {
                parent.Invalidate();
            }
        }


        public static void Suspend(Control control)
        {
            // Same WM_SETREDRAW switch as SuspendDrawing, but the message goes to the window's
            // default procedure instead of through SendMessage.
            Message msgSuspendUpdate = Message.Create(control.Handle, WM_SETREDRAW, IntPtr.Zero, IntPtr.Zero);

            NativeWindow window = NativeWindow.FromHandle(control.Handle);
            window.DefWndProc(ref msgSuspendUpdate);
        }
        public static void Resume(Control control)
        {
            // Create a C "true" boolean as an IntPtr
            IntPtr wparam = new IntPtr(1);
            // Unlike ResumeDrawing, this always invalidates after turning redraw back on.
            Message msgResumeUpdate = Message.Create(control.Handle, WM_SETREDRAW, wparam, IntPtr.Zero);

            NativeWindow window = NativeWindow.FromHandle(control.Handle);
            window.DefWndProc(ref msgResumeUpdate);

            control.Invalidate();
        }

        public static void MoveForm(Control control, int leftX, int topY, int Width, int Height, bool repaint)
        {
            // Moves and sizes the native window directly in one call, without going through the
            // WinForms Location and Size properties.
            MoveWindow(control.Handle, leftX, topY, Width, Height, repaint);
        }

        public static void MySetWindowPos(IntPtr hWnd, IntPtr hWndInsertAfter, int X, int Y, int cx, int cy, uint uFlags)
        {
            SetWindowPos(hWnd, hWndInsertAfter, X, Y, cx, cy, uFlags);
        }
    } // public class
}
