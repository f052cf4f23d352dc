/*
 * A link label that keeps the hand cursor. InitializeComponent sets the arrow cursor, and the
 * constructor then replaces it with the hand cursor. Every mouse move sets the hand cursor again,
 * so any cursor change made elsewhere lasts only until the pointer next moves.
 */
using System.ComponentModel;
using System.Windows.Forms;

namespace ADFinder.CustomControls
{
    #region Overview
    // This class inherit System.Windows.Forms.LinkLabel and keeps the hand cursor while the mouse is over the control.
    #endregion
    public class MyLinkLabel : System.Windows.Forms.LinkLabel
    {
        private System.ComponentModel.IContainer components;
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if ((components != null))
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.Cursor = Cursors.Arrow;
            this.ResumeLayout(false);
        }

        #region Construtors
        public MyLinkLabel() : base()
        {
            InitializeComponent();
            this.Cursor = Cursors.Hand;
        }
        #endregion

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            // This runs after the base call, so it overrides whatever cursor the base mouse-move
            // handling chose.
            this.Cursor = Cursors.Hand;
        }
    }
    //end class - MyLinkLabel
}
