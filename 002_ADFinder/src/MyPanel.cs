/*
 * Paints its background only in the designer and skips it at run time.
 */
using System.Windows.Forms;

namespace ADFinder
{
    class MyPanel:Panel
    {
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            if (this.DesignMode)
                base.OnPaintBackground(e);
        }
    }
}
