/*
 * Loads four display and sync preferences into this options page and writes them back on OK. On
 * Load, the stored width picks a radio button, and each stored number is clamped into its
 * control's range before it is shown. The fading and sync times are stored in milliseconds and
 * shown in seconds. Changing the sync interval updates a label that shows it as
 * hours:minutes:seconds.
 */
using System.Windows.Forms;

using Common = ADFinder.Common;
using DbsConfig = ADFinder.DBS.RemoteDbConfig;

namespace ADFinder
{
	public class MiscFormPage : BaseFormPage
	{
		private System.ComponentModel.IContainer components = null;
		private System.Windows.Forms.GroupBox groupBox3;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.NumericUpDown NumUpDn_FadingOutDuration;
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.RadioButton rbutLarge;
		private System.Windows.Forms.RadioButton rButNormal;
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.NumericUpDown NumUpDn_MaxResultToDisp;
		private System.Windows.Forms.GroupBox groupBox4;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.NumericUpDown NumUpDn_ADSyncInterval;
        private System.Windows.Forms.Label Lbl_ADSyncInterval;

		public MiscFormPage( string szFormName )
			: base( szFormName )
		{
			InitializeComponent();
		}

		private void MiscFormPage_Load( object sender, System.EventArgs e )
		{
                       this.BackColor = System.Drawing.Color.Linen;
			// Let the frame size be a constant %%
			if( FinderRegistry.FormWidth == System.Convert.ToUInt32( Common.FormSize.Large) )
			{
				// Any stored width other than Large selects Normal.
				rbutLarge.Checked = true;
				rButNormal.Checked = false;
			}
			else 
			{
				rButNormal.Checked = true;
				rbutLarge.Checked = false;
			}

			// #2: Fading out duration
			int nTemp = AppReg.Instance.HideFormFadingTimeout / 1000;
			// NumericUpDown.Value throws when set outside Minimum..Maximum, so the stored value is
			// clamped first; e.g. 45000 ms gives 45, which is lowered to 30.
			nTemp = System.Math.Min( nTemp, (int)NumUpDn_FadingOutDuration.Maximum );
			nTemp = System.Math.Max( nTemp, (int)NumUpDn_FadingOutDuration.Minimum );
			NumUpDn_FadingOutDuration.Value = nTemp;

			// #3: Max. Number of Rows to be Retrieved from DB
			nTemp = FinderRegistry.DbsSelectTOPNumber;
			// The range here is 10 to 1000000 rows.
			nTemp = System.Math.Min( nTemp, (int)NumUpDn_MaxResultToDisp.Maximum ); 
			nTemp = System.Math.Max( nTemp, (int)NumUpDn_MaxResultToDisp.Minimum ); 
			NumUpDn_MaxResultToDisp.Value = nTemp;

            // #4: Sync time interval
            nTemp = AppReg.Instance.Sync_Interval / 1000;
            // For example, 10000 ms gives 10, which is raised to the minimum of 30.
            nTemp = System.Math.Min(nTemp, (int)NumUpDn_ADSyncInterval.Maximum);
            nTemp = System.Math.Max(nTemp, (int)NumUpDn_ADSyncInterval.Minimum);
            // Setting a value that differs from the current one raises ValueChanged, which
            // refreshes the hh:mm:ss label.
            NumUpDn_ADSyncInterval.Value = nTemp;
		}

		/// <summary>
		/// This reverses Load: the seconds shown are multiplied by 1000 before they are stored. The
		/// controls have already kept each value in range.
		/// </summary>
		public override bool ProcessButtonOK()
		{
			// #1: Window size 
			if( rButNormal.Checked )
				FinderRegistry.FormWidth = (int) Common.FormSize.Normal;
			else 
				FinderRegistry.FormWidth = (int) Common.FormSize.Large;

			// #2: Fading out duration
			AppReg.Instance.HideFormFadingTimeout = (int)NumUpDn_FadingOutDuration.Value * 1000;

			// #3: Max. Number of Rows to be Retrieved from DB
			FinderRegistry.DbsSelectTOPNumber = (int) NumUpDn_MaxResultToDisp.Value;

            // #4: Sync interval
            AppReg.Instance.Sync_Interval = (int)NumUpDn_ADSyncInterval.Value * 1000;

			return true;
		}

        private void NumUpDn_ADSyncInterval_ValueChanged(object sender, System.EventArgs e)
        {
            // With 3725 s, this gives 1 h, then (3725-3600)/60 = 2 min, then 5 s, so the label
            // reads "[ 1:2:5 ]" with no zero padding.
            int nTime = (int)NumUpDn_ADSyncInterval.Value;
            int nHrs = nTime / 3600;
            int nMins = (nTime - nHrs * 3600) / 60;
            int nSec = nTime - nHrs * 3600 - nMins * 60;

            Lbl_ADSyncInterval.Text = "  [ " + nHrs + ":" + nMins + ":" + nSec  + " ]" ;
            Lbl_ADSyncInterval.Refresh();
        }


		#region constructor
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing && (components != null) )
			{
				components.Dispose();
			}
			base.Dispose( disposing );
		}
	
		// Designed method
		private void InitializeComponent()
		{
			this.groupBox3 = new System.Windows.Forms.GroupBox();
			this.label1 = new System.Windows.Forms.Label();
			this.NumUpDn_FadingOutDuration = new System.Windows.Forms.NumericUpDown();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.rbutLarge = new System.Windows.Forms.RadioButton();
			this.rButNormal = new System.Windows.Forms.RadioButton();
			this.groupBox2 = new System.Windows.Forms.GroupBox();
			this.NumUpDn_MaxResultToDisp = new System.Windows.Forms.NumericUpDown();
            this.groupBox4 = new System.Windows.Forms.GroupBox();
            this.label2 = new System.Windows.Forms.Label();
            this.NumUpDn_ADSyncInterval = new System.Windows.Forms.NumericUpDown();
            this.Lbl_ADSyncInterval = new System.Windows.Forms.Label();
            this.groupBox3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.NumUpDn_FadingOutDuration)).BeginInit();
            this.groupBox1.SuspendLayout();
            this.groupBox2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.NumUpDn_MaxResultToDisp)).BeginInit();
            this.groupBox4.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.NumUpDn_ADSyncInterval)).BeginInit();
            this.SuspendLayout();
            // 
            // groupBox3
            // 
            this.groupBox3.Controls.Add(this.label1);
            this.groupBox3.Controls.Add(this.NumUpDn_FadingOutDuration);
            this.groupBox3.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.groupBox3.Location = new System.Drawing.Point(28, 126);
            this.groupBox3.Name = "groupBox3";
            this.groupBox3.Size = new System.Drawing.Size(327, 80);
            this.groupBox3.TabIndex = 14;
            this.groupBox3.TabStop = false;
            this.groupBox3.Text = " Dialog Fading out Duration";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.label1.Location = new System.Drawing.Point(93, 40);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(34, 18);
            this.label1.TabIndex = 12;
            this.label1.Text = "Sec";
            // 
            // NumUpDn_FadingOutDuration
            // 
            this.NumUpDn_FadingOutDuration.Location = new System.Drawing.Point(15, 37);
            this.NumUpDn_FadingOutDuration.Maximum = new decimal(new int[] {
            30,
            0,
            0,
            0});
            this.NumUpDn_FadingOutDuration.Minimum = new decimal(new int[] {
            5,
            0,
            0,
            0});
            this.NumUpDn_FadingOutDuration.Name = "NumUpDn_FadingOutDuration";
            this.NumUpDn_FadingOutDuration.Size = new System.Drawing.Size(72, 24);
            this.NumUpDn_FadingOutDuration.TabIndex = 11;
            this.NumUpDn_FadingOutDuration.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.NumUpDn_FadingOutDuration.Value = new decimal(new int[] {
            7,
            0,
            0,
            0});
            // 
            // groupBox1
            // 
            this.groupBox1.Controls.Add(this.rbutLarge);
            this.groupBox1.Controls.Add(this.rButNormal);
            this.groupBox1.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.groupBox1.Location = new System.Drawing.Point(27, 228);
            this.groupBox1.Name = "groupBox1";
            this.groupBox1.Size = new System.Drawing.Size(328, 82);
            this.groupBox1.TabIndex = 13;
            this.groupBox1.TabStop = false;
            this.groupBox1.Text = " Window Size ";
            // 
            // rbutLarge
            // 
            this.rbutLarge.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.rbutLarge.Location = new System.Drawing.Point(17, 50);
            this.rbutLarge.Name = "rbutLarge";
            this.rbutLarge.Size = new System.Drawing.Size(96, 28);
            this.rbutLarge.TabIndex = 2;
            this.rbutLarge.Text = "Large";
            // 
            // rButNormal
            // 
            this.rButNormal.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.rButNormal.Location = new System.Drawing.Point(17, 23);
            this.rButNormal.Name = "rButNormal";
            this.rButNormal.Size = new System.Drawing.Size(86, 27);
            this.rButNormal.TabIndex = 0;
            this.rButNormal.Text = "Normal";
            // 
            // groupBox2
            // 
            this.groupBox2.BackColor = System.Drawing.Color.Transparent;
            this.groupBox2.Controls.Add(this.NumUpDn_MaxResultToDisp);
            this.groupBox2.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.groupBox2.Location = new System.Drawing.Point(28, 24);
            this.groupBox2.Name = "groupBox2";
            this.groupBox2.Size = new System.Drawing.Size(327, 80);
            this.groupBox2.TabIndex = 14;
            this.groupBox2.TabStop = false;
            this.groupBox2.Text = " Max. Number of Results to Display ";
            // 
            // NumUpDn_MaxResultToDisp
            // 
            this.NumUpDn_MaxResultToDisp.Location = new System.Drawing.Point(13, 33);
            this.NumUpDn_MaxResultToDisp.Maximum = new decimal(new int[] {
            1000000,
            0,
            0,
            0});
            this.NumUpDn_MaxResultToDisp.Minimum = new decimal(new int[] {
            10,
            0,
            0,
            0});
            this.NumUpDn_MaxResultToDisp.Name = "NumUpDn_MaxResultToDisp";
            this.NumUpDn_MaxResultToDisp.Size = new System.Drawing.Size(74, 24);
            this.NumUpDn_MaxResultToDisp.TabIndex = 11;
            this.NumUpDn_MaxResultToDisp.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.NumUpDn_MaxResultToDisp.Value = new decimal(new int[] {
            10,
            0,
            0,
            0});
            // 
            // groupBox4
            // 
            this.groupBox4.Controls.Add(this.Lbl_ADSyncInterval);
            this.groupBox4.Controls.Add(this.label2);
            this.groupBox4.Controls.Add(this.NumUpDn_ADSyncInterval);
            this.groupBox4.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(177)));
            this.groupBox4.Location = new System.Drawing.Point(28, 332);
            this.groupBox4.Name = "groupBox4";
            this.groupBox4.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.groupBox4.Size = new System.Drawing.Size(327, 80);
            this.groupBox4.TabIndex = 14;
            this.groupBox4.TabStop = false;
            this.groupBox4.Text = "Active Directory Sync. Interval";
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.label2.Location = new System.Drawing.Point(135, 40);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(34, 18);
            this.label2.TabIndex = 12;
            this.label2.Text = "Sec";
            // 
            // NumUpDn_ADSyncInterval
            // 
            this.NumUpDn_ADSyncInterval.Location = new System.Drawing.Point(15, 37);
            this.NumUpDn_ADSyncInterval.Maximum = new decimal(new int[] {
            100000000,
            0,
            0,
            0});
            this.NumUpDn_ADSyncInterval.Minimum = new decimal(new int[] {
            30,
            0,
            0,
            0});
            this.NumUpDn_ADSyncInterval.Name = "NumUpDn_ADSyncInterval";
            this.NumUpDn_ADSyncInterval.Size = new System.Drawing.Size(112, 24);
            this.NumUpDn_ADSyncInterval.TabIndex = 11;
            this.NumUpDn_ADSyncInterval.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            this.NumUpDn_ADSyncInterval.Value = new decimal(new int[] {
            30,
            0,
            0,
            0});
            this.NumUpDn_ADSyncInterval.ValueChanged += new System.EventHandler(this.NumUpDn_ADSyncInterval_ValueChanged);
            // 
            // Lbl_ADSyncInterval
            // 
            this.Lbl_ADSyncInterval.AutoSize = true;
            this.Lbl_ADSyncInterval.Location = new System.Drawing.Point(179, 40);
            this.Lbl_ADSyncInterval.Name = "Lbl_ADSyncInterval";
            this.Lbl_ADSyncInterval.Size = new System.Drawing.Size(64, 18);
            this.Lbl_ADSyncInterval.TabIndex = 13;
            this.Lbl_ADSyncInterval.Text = "[            ]";
            // 
            // MiscFormPage
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(528, 428);
            this.Controls.Add(this.groupBox2);
            this.Controls.Add(this.groupBox4);
            this.Controls.Add(this.groupBox3);
            this.Controls.Add(this.groupBox1);
            this.Name = "MiscFormPage";
            this.Text = "MiscFormPage";
            this.Load += new System.EventHandler(this.MiscFormPage_Load);
            this.groupBox3.ResumeLayout(false);
            this.groupBox3.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.NumUpDn_FadingOutDuration)).EndInit();
            this.groupBox1.ResumeLayout(false);
            this.groupBox2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.NumUpDn_MaxResultToDisp)).EndInit();
            this.groupBox4.ResumeLayout(false);
            this.groupBox4.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.NumUpDn_ADSyncInterval)).EndInit();
            this.ResumeLayout(false);

		}
		#endregion
	}
}
