using System;
using System.ComponentModel;
using System.Drawing ; 
using System.Windows.Forms ; 

namespace ExControls
{
	/// <summary>
	/// Summary description for RoundCornerButton.
	/// </summary>
	public class RoundCornerButton : System.Windows.Forms.Button
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;
		private System.Windows.Forms.Button button1;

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
			this.button1 = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// button1
			// 
			this.button1.Location = new System.Drawing.Point(0, 0);
			this.button1.Name = "button1";
			this.button1.Size = new System.Drawing.Size(75, 23);
			this.button1.TabIndex = 0;
			this.button1.Text = "button1";
			this.button1.UseVisualStyleBackColor = true;
			this.Resize += new System.EventHandler(this.RoundRectButton_Resize);
			// 
			// RoundRectButton
			// 
			this.Text = "RoundButton";
			this.ResumeLayout(false);

		}
		#endregion

		//**********************************
		/// <summary> 
		///   Constructor
		///  Initializes a new instance of the class. 
		/// </summary> 
		//**********************************
		public RoundCornerButton()
		{
			InitializeComponent();
			// Called once at construction so the initial size goes through the same path as later
			// resizes.
			RoundRectButton_Resize(null , null) ; 
    
		}

		//**********************************
		/// <summary>
		/// Resize handler of the control
		/// </summary> 
		/// <param name="sender">Event's sender </param>
		/// <param name="e">Event's e </param> 
		//**********************************
		private void RoundRectButton_Resize(object sender, System.EventArgs e)
		{
		}


	}
}
