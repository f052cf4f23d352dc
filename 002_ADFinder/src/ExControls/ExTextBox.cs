using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace ExControls
{
	/// <summary>
	/// Summary description for ExTextBox.
	/// </summary>
	public class ExTextBox : System.Windows.Forms.TextBox
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
		/// <summary>
		/// Corner radius in pixels; changing it takes effect only at the next resize.
		/// </summary>
		private float m_radius = 5;
		public ExTextBox()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
			
			// AutoSize is turned off so the height can be set freely and the rounded region
			// follows any size.
			this.AutoSize = false;
		}

		public float Radius
		{
			get
			{
				return m_radius;
			}
			set
			{
				m_radius = value;
			}
		}
		
		private void ExTextBox_Resize(object sender, System.EventArgs e)
		{
			// The clip region is rebuilt on every resize because a region fixed at one size would
			// cut off or leave square corners at another.
			Rectangle rect =  new Rectangle(0, 0, this.Width, this.Height);
			System.Drawing.Drawing2D.GraphicsPath path = Helper.GetRoundRectPath(rect, m_radius);
			Region oldRegion = this.Region;
			this.Region = new Region(path);
			path.Dispose();
			if (oldRegion != null)
				oldRegion.Dispose();
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.SuspendLayout();
			// 
			// ExTextBox
			// 
			this.Size = new System.Drawing.Size(263, 20);
			this.Resize += new System.EventHandler(this.ExTextBox_Resize);
			this.ResumeLayout(false);

		}
		#endregion
	}
}
