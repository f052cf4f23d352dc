/*
 * Shows a fixed-size settings dialog for which directory columns are shown and searched, plus a
 * phone-row option, the form width and a hide timeout. On Load, frmSettings_Load takes row
 * positions from the designer-placed name checkboxes, and SetGui stacks each column's show/search
 * pair into rows and copies the stored flags into them. Each checkbox change runs
 * SyncShowAndSearchFieldsCheckBoxes, which unchecks a column's search box whenever its show box is
 * unchecked. Either OK button runs ProcessButtonOK, which writes everything back to the column
 * config, AppReg and FinderRegistry and closes with DialogResult.OK; cancel closes with Cancel and
 * writes nothing.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

using ADFinder.Common;

namespace ADFinder
{
	public class MainFormPage : System.Windows.Forms.Form
	{
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.GroupBox groupBox2;
		private System.Windows.Forms.CheckBox chkBox_showFax;
		private System.Windows.Forms.CheckBox chkBox_showEmail;
		private System.Windows.Forms.RadioButton rButNormal;
		private System.Windows.Forms.RadioButton rbutLarge;
		private System.Windows.Forms.Button butOk;
		private System.Windows.Forms.Button butCancel;
		/// <summary>
		/// Hide timeout in whole seconds, limited to 5–30 with a designer default of 20;
		/// frmSettings_Load clamps the stored value into this range and ProcessButtonOK converts it
		/// back to milliseconds.
		/// </summary>
		private System.Windows.Forms.NumericUpDown numericUpDown1;
		private System.Windows.Forms.GroupBox groupBox3;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.CheckBox chkBox_showMobile;
		private System.Windows.Forms.CheckBox chkBox_showPhone;
		private System.Windows.Forms.CheckBox chkBox_showNotes;
		private System.Windows.Forms.CheckBox chkBox_showTitle;
		private System.Windows.Forms.CheckBox chkBox_showDepartment;
		private System.Windows.Forms.CheckBox chkBox_showOffice;
		private System.Windows.Forms.CheckBox chkBox_showName;
		private System.Windows.Forms.CheckBox chkBox_showSurname;
		private System.Windows.Forms.CheckBox chkBox_searchName;
		private System.Windows.Forms.CheckBox chkBox_searchSurname;
		private System.Windows.Forms.CheckBox chkBox_searchNotes;
		private System.Windows.Forms.CheckBox chkBox_searchTitle;
		private System.Windows.Forms.CheckBox chkBox_searchDepartment;
		private System.Windows.Forms.CheckBox chkBox_searchOffice;
		private System.Windows.Forms.CheckBox chkBox_searchPhone;
		private System.Windows.Forms.CheckBox chkBox_searchMobile;
		private System.Windows.Forms.CheckBox chkBox_searchEmail;
		private System.Windows.Forms.CheckBox chkBox_searchFax;
		private System.Windows.Forms.GroupBox groupBox4;
		private System.Windows.Forms.CheckBox chkBox_OnlyPhoneRow;
		private System.Windows.Forms.CheckBox chkBox_searchCoreID;
        private System.Windows.Forms.CheckBox chkBox_showCoreID;

		private System.Windows.Forms.CheckBox chkBox_searchEmployeeID;
		private System.Windows.Forms.CheckBox chkBox_showEmployeeID;
		private System.ComponentModel.Container components = null;
		private System.Windows.Forms.RadioButton rbutCustom;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.NumericUpDown numUpDn_Width;
		private System.Windows.Forms.NumericUpDown numUpDn_Height;
		private System.Windows.Forms.GroupBox groupBox7;
		private System.Windows.Forms.CheckBox checkBox3;
		private System.Windows.Forms.GroupBox groupBox6;
		private System.Windows.Forms.Label label4;
		private System.Windows.Forms.NumericUpDown numericUpDown2;
		private System.Windows.Forms.Button button2;
		private System.Windows.Forms.Button button1;
		private System.Windows.Forms.GroupBox groupBox5;
		private System.Windows.Forms.RadioButton radioButton1;
		private System.Windows.Forms.RadioButton radioButton2;

		public MainFormPage()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();
		}

		/// <summary>
		/// Owned components are disposed only on an explicit dispose, not from the finalizer path;
		/// the base form is disposed in both cases.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if (disposing)
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainFormPage));
			this.chkBox_showFax = new System.Windows.Forms.CheckBox();
			this.chkBox_showEmail = new System.Windows.Forms.CheckBox();
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.rbutLarge = new System.Windows.Forms.RadioButton();
			this.rButNormal = new System.Windows.Forms.RadioButton();
			this.groupBox2 = new System.Windows.Forms.GroupBox();
			this.chkBox_searchEmployeeID = new System.Windows.Forms.CheckBox();
			this.chkBox_showEmployeeID = new System.Windows.Forms.CheckBox();
			this.groupBox7 = new System.Windows.Forms.GroupBox();
			this.checkBox3 = new System.Windows.Forms.CheckBox();
			this.chkBox_searchCoreID = new System.Windows.Forms.CheckBox();
			this.groupBox6 = new System.Windows.Forms.GroupBox();
			this.label4 = new System.Windows.Forms.Label();
			this.numericUpDown2 = new System.Windows.Forms.NumericUpDown();
			this.chkBox_showCoreID = new System.Windows.Forms.CheckBox();
			this.chkBox_searchName = new System.Windows.Forms.CheckBox();
			this.chkBox_searchSurname = new System.Windows.Forms.CheckBox();
			this.button2 = new System.Windows.Forms.Button();
			this.chkBox_searchNotes = new System.Windows.Forms.CheckBox();
			this.button1 = new System.Windows.Forms.Button();
			this.chkBox_searchTitle = new System.Windows.Forms.CheckBox();
			this.chkBox_searchDepartment = new System.Windows.Forms.CheckBox();
			this.groupBox5 = new System.Windows.Forms.GroupBox();
			this.radioButton1 = new System.Windows.Forms.RadioButton();
			this.radioButton2 = new System.Windows.Forms.RadioButton();
			this.chkBox_searchOffice = new System.Windows.Forms.CheckBox();
			this.chkBox_searchPhone = new System.Windows.Forms.CheckBox();
			this.chkBox_searchMobile = new System.Windows.Forms.CheckBox();
			this.chkBox_searchEmail = new System.Windows.Forms.CheckBox();
			this.chkBox_searchFax = new System.Windows.Forms.CheckBox();
			this.chkBox_showName = new System.Windows.Forms.CheckBox();
			this.chkBox_showSurname = new System.Windows.Forms.CheckBox();
			this.chkBox_showNotes = new System.Windows.Forms.CheckBox();
			this.chkBox_showTitle = new System.Windows.Forms.CheckBox();
			this.chkBox_showDepartment = new System.Windows.Forms.CheckBox();
			this.chkBox_showOffice = new System.Windows.Forms.CheckBox();
			this.chkBox_showPhone = new System.Windows.Forms.CheckBox();
			this.chkBox_showMobile = new System.Windows.Forms.CheckBox();
			this.butOk = new System.Windows.Forms.Button();
			this.butCancel = new System.Windows.Forms.Button();
			this.numericUpDown1 = new System.Windows.Forms.NumericUpDown();
			this.groupBox3 = new System.Windows.Forms.GroupBox();
			this.label1 = new System.Windows.Forms.Label();
			this.groupBox4 = new System.Windows.Forms.GroupBox();
			this.chkBox_OnlyPhoneRow = new System.Windows.Forms.CheckBox();
			this.rbutCustom = new System.Windows.Forms.RadioButton();
			this.label2 = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.numUpDn_Height = new System.Windows.Forms.NumericUpDown();
			this.numUpDn_Width = new System.Windows.Forms.NumericUpDown();
			
			
			this.groupBox1.SuspendLayout();
			this.groupBox2.SuspendLayout();
			this.groupBox7.SuspendLayout();
			this.groupBox6.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.numericUpDown2)).BeginInit();
			this.groupBox5.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.numericUpDown1)).BeginInit();
			this.groupBox3.SuspendLayout();
			this.groupBox4.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.numUpDn_Height)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.numUpDn_Width)).BeginInit();
			this.SuspendLayout();
			
			resources.ApplyResources(this.chkBox_showFax, "chkBox_showFax");
			this.chkBox_showFax.Name = "chkBox_showFax";
			this.chkBox_showFax.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showEmail, "chkBox_showEmail");
			this.chkBox_showEmail.Name = "chkBox_showEmail";
			this.chkBox_showEmail.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			this.groupBox1.Controls.Add(this.rbutLarge);
			this.groupBox1.Controls.Add(this.rButNormal);
			resources.ApplyResources(this.groupBox1, "groupBox1");
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.TabStop = false;
			
			resources.ApplyResources(this.rbutLarge, "rbutLarge");
			this.rbutLarge.Name = "rbutLarge";
			
			resources.ApplyResources(this.rButNormal, "rButNormal");
			this.rButNormal.Name = "rButNormal";
			
			
			this.groupBox2.Controls.Add(this.chkBox_searchEmployeeID);
			this.groupBox2.Controls.Add(this.chkBox_showEmployeeID);
			this.groupBox2.Controls.Add(this.groupBox7);
			this.groupBox2.Controls.Add(this.chkBox_searchCoreID);
			this.groupBox2.Controls.Add(this.groupBox6);
			this.groupBox2.Controls.Add(this.chkBox_showCoreID);
			this.groupBox2.Controls.Add(this.chkBox_searchName);
			this.groupBox2.Controls.Add(this.chkBox_searchSurname);
			this.groupBox2.Controls.Add(this.button2);
			this.groupBox2.Controls.Add(this.chkBox_searchNotes);
			this.groupBox2.Controls.Add(this.button1);
			this.groupBox2.Controls.Add(this.chkBox_searchTitle);
			this.groupBox2.Controls.Add(this.chkBox_searchDepartment);
			this.groupBox2.Controls.Add(this.groupBox5);
			this.groupBox2.Controls.Add(this.chkBox_searchOffice);
			this.groupBox2.Controls.Add(this.chkBox_searchPhone);
			this.groupBox2.Controls.Add(this.chkBox_searchMobile);
			this.groupBox2.Controls.Add(this.chkBox_searchEmail);
			this.groupBox2.Controls.Add(this.chkBox_searchFax);
			this.groupBox2.Controls.Add(this.chkBox_showName);
			this.groupBox2.Controls.Add(this.chkBox_showSurname);
			this.groupBox2.Controls.Add(this.chkBox_showNotes);
			this.groupBox2.Controls.Add(this.chkBox_showTitle);
			this.groupBox2.Controls.Add(this.chkBox_showDepartment);
			this.groupBox2.Controls.Add(this.chkBox_showOffice);
			this.groupBox2.Controls.Add(this.chkBox_showPhone);
			this.groupBox2.Controls.Add(this.chkBox_showMobile);
			this.groupBox2.Controls.Add(this.chkBox_showEmail);
			this.groupBox2.Controls.Add(this.chkBox_showFax);
			resources.ApplyResources(this.groupBox2, "groupBox2");
			this.groupBox2.Name = "groupBox2";
			this.groupBox2.TabStop = false;
			this.groupBox2.Enter += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_searchEmployeeID, "chkBox_searchEmployeeID");
			this.chkBox_searchEmployeeID.Name = "chkBox_searchEmployeeID";
			this.chkBox_searchEmployeeID.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showEmployeeID, "chkBox_showEmployeeID");
			this.chkBox_showEmployeeID.Name = "chkBox_showEmployeeID";
			this.chkBox_showEmployeeID.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			this.groupBox7.Controls.Add(this.checkBox3);
			resources.ApplyResources(this.groupBox7, "groupBox7");
			this.groupBox7.Name = "groupBox7";
			this.groupBox7.TabStop = false;
			
			resources.ApplyResources(this.checkBox3, "checkBox3");
			this.checkBox3.Name = "checkBox3";
			
			resources.ApplyResources(this.chkBox_searchCoreID, "chkBox_searchCoreID");
			this.chkBox_searchCoreID.Name = "chkBox_searchCoreID";
			this.chkBox_searchCoreID.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			this.groupBox6.Controls.Add(this.label4);
			this.groupBox6.Controls.Add(this.numericUpDown2);
			resources.ApplyResources(this.groupBox6, "groupBox6");
			this.groupBox6.Name = "groupBox6";
			this.groupBox6.TabStop = false;
			
			resources.ApplyResources(this.label4, "label4");
			this.label4.Name = "label4";
			
			resources.ApplyResources(this.numericUpDown2, "numericUpDown2");
			this.numericUpDown2.Maximum = new System.Decimal(new int[] {
				30,
				0,
				0,
				0});
			this.numericUpDown2.Minimum = new System.Decimal(new int[] {
				5,
				0,
				0,
				0});
			this.numericUpDown2.Name = "numericUpDown2";
			this.numericUpDown2.Value = new System.Decimal(new int[] {
				7,
				0,
				0,
				0});
			
			resources.ApplyResources(this.chkBox_showCoreID, "chkBox_showCoreID");
			this.chkBox_showCoreID.Name = "chkBox_showCoreID";
			this.chkBox_showCoreID.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_searchName, "chkBox_searchName");
			this.chkBox_searchName.Name = "chkBox_searchName";
			this.chkBox_searchName.UseVisualStyleBackColor = true;
			this.chkBox_searchName.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_searchSurname, "chkBox_searchSurname");
			this.chkBox_searchSurname.Name = "chkBox_searchSurname";
			this.chkBox_searchSurname.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.button2, "button2");
			this.button2.Name = "button2";
			this.button2.Click += new System.EventHandler(this.butCancel_Click);
			
			resources.ApplyResources(this.chkBox_searchNotes, "chkBox_searchNotes");
			this.chkBox_searchNotes.Name = "chkBox_searchNotes";
			this.chkBox_searchNotes.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.button1, "button1");
			this.button1.Name = "button1";
			this.button1.Click += new System.EventHandler(this.butOk_Click);
			
			resources.ApplyResources(this.chkBox_searchTitle, "chkBox_searchTitle");
			this.chkBox_searchTitle.Name = "chkBox_searchTitle";
			this.chkBox_searchTitle.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_searchDepartment, "chkBox_searchDepartment");
			this.chkBox_searchDepartment.Name = "chkBox_searchDepartment";
			this.chkBox_searchDepartment.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			this.groupBox5.Controls.Add(this.radioButton1);
			this.groupBox5.Controls.Add(this.radioButton2);
			resources.ApplyResources(this.groupBox5, "groupBox5");
			this.groupBox5.Name = "groupBox5";
			this.groupBox5.TabStop = false;
			
			resources.ApplyResources(this.radioButton1, "radioButton1");
			this.radioButton1.Name = "radioButton1";
			
			resources.ApplyResources(this.radioButton2, "radioButton2");
			this.radioButton2.Name = "radioButton2";
			
			resources.ApplyResources(this.chkBox_searchOffice, "chkBox_searchOffice");
			this.chkBox_searchOffice.Name = "chkBox_searchOffice";
			this.chkBox_searchOffice.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_searchPhone, "chkBox_searchPhone");
			this.chkBox_searchPhone.Name = "chkBox_searchPhone";
			this.chkBox_searchPhone.UseVisualStyleBackColor = true;
			this.chkBox_searchPhone.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_searchMobile, "chkBox_searchMobile");
			this.chkBox_searchMobile.Name = "chkBox_searchMobile";
			this.chkBox_searchMobile.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_searchEmail, "chkBox_searchEmail");
			this.chkBox_searchEmail.Name = "chkBox_searchEmail";
			this.chkBox_searchEmail.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_searchFax, "chkBox_searchFax");
			this.chkBox_searchFax.Name = "chkBox_searchFax";
			this.chkBox_searchFax.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showName, "chkBox_showName");
			this.chkBox_showName.Name = "chkBox_showName";
			this.chkBox_showName.UseVisualStyleBackColor = true;
			this.chkBox_showName.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showSurname, "chkBox_showSurname");
			this.chkBox_showSurname.Name = "chkBox_showSurname";
			this.chkBox_showSurname.UseVisualStyleBackColor = true;
			this.chkBox_showSurname.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showNotes, "chkBox_showNotes");
			this.chkBox_showNotes.Name = "chkBox_showNotes";
			this.chkBox_showNotes.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showTitle, "chkBox_showTitle");
			this.chkBox_showTitle.Name = "chkBox_showTitle";
			this.chkBox_showTitle.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showDepartment, "chkBox_showDepartment");
			this.chkBox_showDepartment.Name = "chkBox_showDepartment";
			this.chkBox_showDepartment.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showOffice, "chkBox_showOffice");
			this.chkBox_showOffice.Name = "chkBox_showOffice";
			this.chkBox_showOffice.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showPhone, "chkBox_showPhone");
			this.chkBox_showPhone.Name = "chkBox_showPhone";
			this.chkBox_showPhone.UseVisualStyleBackColor = true;
			this.chkBox_showPhone.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.chkBox_showMobile, "chkBox_showMobile");
			this.chkBox_showMobile.Name = "chkBox_showMobile";
			this.chkBox_showMobile.CheckedChanged += new System.EventHandler(this.ChkBox_ShowOrSearch_CheckedChanged);
			
			resources.ApplyResources(this.butOk, "butOk");
			this.butOk.Name = "butOk";
			this.butOk.Click += new System.EventHandler(this.butOk_Click);
			
			resources.ApplyResources(this.butCancel, "butCancel");
			this.butCancel.Name = "butCancel";
			this.butCancel.Click += new System.EventHandler(this.butCancel_Click);
			
			resources.ApplyResources(this.numericUpDown1, "numericUpDown1");
			this.numericUpDown1.Maximum = new System.Decimal(new int[] {
				30,
				0,
				0,
				0});
			this.numericUpDown1.Minimum = new System.Decimal(new int[] {
				5,
				0,
				0,
				0});
			this.numericUpDown1.Name = "numericUpDown1";
			this.numericUpDown1.Value = new System.Decimal(new int[] {
				20,
				0,
				0,
				0});
			
			this.groupBox3.Controls.Add(this.label1);
			this.groupBox3.Controls.Add(this.numericUpDown1);
			resources.ApplyResources(this.groupBox3, "groupBox3");
			this.groupBox3.Name = "groupBox3";
			this.groupBox3.TabStop = false;
			
			resources.ApplyResources(this.label1, "label1");
			this.label1.Name = "label1";
			
			this.groupBox4.Controls.Add(this.chkBox_OnlyPhoneRow);
			resources.ApplyResources(this.groupBox4, "groupBox4");
			this.groupBox4.Name = "groupBox4";
			this.groupBox4.TabStop = false;
			
			resources.ApplyResources(this.chkBox_OnlyPhoneRow, "chkBox_OnlyPhoneRow");
			this.chkBox_OnlyPhoneRow.Name = "chkBox_OnlyPhoneRow";
			
			resources.ApplyResources(this.rbutCustom, "rbutCustom");
			this.rbutCustom.Name = "rbutCustom";
			
			resources.ApplyResources(this.label2, "label2");
			this.label2.Name = "label2";
			
			resources.ApplyResources(this.label3, "label3");
			this.label3.Name = "label3";
			
			resources.ApplyResources(this.numUpDn_Height, "numUpDn_Height");
			this.numUpDn_Height.Maximum = new System.Decimal(new int[] {
				30,
				0,
				0,
				0});
			this.numUpDn_Height.Minimum = new System.Decimal(new int[] {
				5,
				0,
				0,
				0});
			this.numUpDn_Height.Name = "numUpDn_Height";
			this.numUpDn_Height.Value = new System.Decimal(new int[] {
				7,
				0,
				0,
				0});
			
			resources.ApplyResources(this.numUpDn_Width, "numUpDn_Width");
			this.numUpDn_Width.Maximum = new System.Decimal(new int[] {
				30,
				0,
				0,
				0});
			this.numUpDn_Width.Minimum = new System.Decimal(new int[] {
				5,
				0,
				0,
				0});
			this.numUpDn_Width.Name = "numUpDn_Width";
			this.numUpDn_Width.Value = new System.Decimal(new int[] {
				7,
				0,
				0,
				0});
			
			resources.ApplyResources(this, "$this");
			this.BackColor = System.Drawing.Color.White;
			this.Controls.Add(this.rbutCustom);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.groupBox4);
			this.Controls.Add(this.numUpDn_Width);
			this.Controls.Add(this.groupBox3);
			this.Controls.Add(this.numUpDn_Height);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.butCancel);
			this.Controls.Add(this.butOk);
			this.Controls.Add(this.groupBox2);
			this.Controls.Add(this.groupBox1);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
			this.HelpButton = true;
			this.Name = "MainFormPage";
			this.Load += new System.EventHandler(this.frmSettings_Load);
			this.groupBox1.ResumeLayout(false);
			this.groupBox2.ResumeLayout(false);
			this.groupBox2.PerformLayout();
			this.groupBox7.ResumeLayout(false);
			this.groupBox6.ResumeLayout(false);
			this.groupBox6.PerformLayout();
			((System.ComponentModel.ISupportInitialize)(this.numericUpDown2)).EndInit();
			this.groupBox5.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.numericUpDown1)).EndInit();
			this.groupBox3.ResumeLayout(false);
			this.groupBox3.PerformLayout();
			this.groupBox4.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.numUpDn_Height)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.numUpDn_Width)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		#endregion

		#region Event handlers
		/// <summary>
		/// Copies every show/search checkbox into its column's config item, then the phone-row
		/// flag, width and timeout, and only then sets DialogResult and closes; it always returns
		/// true.
		/// </summary>
		public bool ProcessButtonOK()
		{
			{
				this.ColInfo("FirstName").bShow = chkBox_showName.Checked;
				this.ColInfo("LastName").bShow = chkBox_showSurname.Checked;
				this.ColInfo("Phone").bShow = chkBox_showPhone.Checked;
				this.ColInfo("Mobile").bShow = chkBox_showMobile.Checked;
				this.ColInfo("Fax").bShow = chkBox_showFax.Checked;
				this.ColInfo("Email").bShow = chkBox_showEmail.Checked;
				this.ColInfo("Office").bShow = chkBox_showOffice.Checked;
				this.ColInfo("Department").bShow = chkBox_showDepartment.Checked;
				this.ColInfo("Title").bShow = chkBox_showTitle.Checked;
				this.ColInfo("Notes").bShow = chkBox_showNotes.Checked;
				this.ColInfo("CoreID").bShow = chkBox_showCoreID.Checked;
				this.ColInfo("EmployeeID").bShow = chkBox_showEmployeeID.Checked;

				this.ColInfo("FirstName").bSearchable = chkBox_searchName.Checked;
				this.ColInfo("LastName").bSearchable = chkBox_searchSurname.Checked;
				this.ColInfo("Phone").bSearchable = chkBox_searchPhone.Checked;
				this.ColInfo("Mobile").bSearchable = chkBox_searchMobile.Checked;
				this.ColInfo("Fax").bSearchable = chkBox_searchFax.Checked;
				this.ColInfo("Email").bSearchable = chkBox_searchEmail.Checked;
				this.ColInfo("Office").bSearchable = chkBox_searchOffice.Checked;
				this.ColInfo("Department").bSearchable = chkBox_searchDepartment.Checked;
				this.ColInfo("Title").bSearchable = chkBox_searchTitle.Checked;
				this.ColInfo("Notes").bSearchable = chkBox_searchNotes.Checked;
				this.ColInfo("CoreID").bSearchable = chkBox_searchCoreID.Checked;
				this.ColInfo("EmployeeID").bSearchable = chkBox_searchEmployeeID.Checked;

				// Stored as 1 or 0; frmSettings_Load treats any nonzero value as checked.
				AppReg.Instance.SiSearchResultIncludePhone = chkBox_OnlyPhoneRow.Checked ? 1 : 0;

				// Only the Normal radio button yields the Normal width; any other state, including
				// neither button checked, stores Large.
				if (this.rButNormal.Checked)
					FinderRegistry.FormWidth = (int) Common.FormSize.Normal;
				else
					FinderRegistry.FormWidth = (int) Common.FormSize.Large;

				// Seconds back to milliseconds, e.g. 20 becomes 20000; the decimal value is whole
				// because the control limits are integers.
				AppReg.Instance.HideFormFadingTimeout = (int) this.numericUpDown1.Value * 1000;

				this.DialogResult = DialogResult.OK;
				this.Close();
				return true;
			}
		}

		private void butOk_Click(object sender, System.EventArgs e)
		{
			ProcessButtonOK();
		}

		private void butCancel_Click(object sender, System.EventArgs e)
		{
			this.DialogResult = DialogResult.Cancel;
			this.Close();
		}

		/// <summary>
		/// Looks up the column's config item by database column name on each call, so every use
		/// reads and writes the shared column config directly.
		/// </summary>
		private ADFinder.DBS.LocalDbConfig.TblColumnsConfig.TblColInfoItem ColInfo(string dbsColName)
		{
			return ADFinder.DBS.LocalDbConfig.Inst.tblColumnsConfig.ColItem(dbsColName);
		}

		/// <summary>
		/// Lays out one column's show/search pair: rows marked for the settings page are placed at
		/// the next free row, others are hidden without using a row, so visible rows stay
		/// contiguous.
		/// </summary>
		private void SetGui(CheckBox cbShow, CheckBox cbSearch, string dbsColName)
		{
			if (this.ColInfo(dbsColName).bShowInSetting)
			{
				cbShow.Location   = new Point(this.showColX, this.rowGuiY);
				cbSearch.Location = new Point(this.searchColX, this.rowGuiY);
				cbShow.Visible = true;
				// only relocate visible stuff to avoid gaps
				this.rowGuiY += this.rowGuiGap;
			}
			else
			{
				cbShow.Visible = false;
				cbSearch.Visible = false;
			}

			// The stored flags are applied even to hidden rows, so ProcessButtonOK writes those
			// columns back with their loaded values rather than with designer defaults.
			cbShow.Checked = this.ColInfo(dbsColName).bShow;
			cbSearch.Checked = this.ColInfo(dbsColName).bSearchable; // yes it's not 'else-if'
		}

		private void frmSettings_Load(object sender, System.EventArgs e)
		{
			// Layout origin and spacing come from the designer positions of the first two rows;
			// e.g. name at Y=20 and surname at Y=44 gives a gap of 25, so visible rows land at 20,
			// 45, 70 and so on.
			this.showColX   = this.chkBox_showName.Location.X;
			this.searchColX = this.chkBox_searchName.Location.X;
			this.rowGuiY = this.chkBox_showName.Location.Y;
			this.rowGuiGap = this.chkBox_showSurname.Location.Y - this.chkBox_showName.Location.Y + 1;
			// These calls must run after the four layout fields are set and in this order, since
			// each visible row advances rowGuiY for the next.
			SetGui(chkBox_showName,        chkBox_searchName,       "FirstName");
			SetGui(chkBox_showSurname,     chkBox_searchSurname,    "LastName");
			SetGui(chkBox_showPhone,       chkBox_searchPhone,      "Phone");
			SetGui(chkBox_showMobile,      chkBox_searchMobile,     "Mobile");
			SetGui(chkBox_showEmail,       chkBox_searchEmail,      "Email");
			SetGui(chkBox_showFax,         chkBox_searchFax,        "Fax");
			SetGui(chkBox_showOffice,      chkBox_searchOffice,     "Office");
			SetGui(chkBox_showDepartment,  chkBox_searchDepartment, "Department");
			SetGui(chkBox_showTitle,       chkBox_searchTitle,      "Title");
			SetGui(chkBox_showNotes,       chkBox_searchNotes,      "Notes");
			SetGui(chkBox_showCoreID,      chkBox_searchCoreID,     "CoreID");
			SetGui(chkBox_showEmployeeID,  chkBox_searchEmployeeID, "EmployeeID");

			this.chkBox_OnlyPhoneRow.Checked = (AppReg.Instance.SiSearchResultIncludePhone != 0);

			// CheckedChanged fires only when a value actually changes, so this explicit pass
			// enforces the show-before-search rule for columns whose boxes kept their designer
			// state.
			this.SyncShowAndSearchFieldsCheckBoxes();
			

			// Large is selected only on an exact match; any other stored width shows as Normal.
			if (FinderRegistry.FormWidth == Convert.ToUInt32(Common.FormSize.Large))
			{
				this.rbutLarge.Checked = true;
				this.rButNormal.Checked = false;
			}
			else
			{
				this.rButNormal.Checked = true;
				this.rbutLarge.Checked = false;
			}

			// Milliseconds to whole seconds, then clamped to the control's range so setting Value
			// cannot fall outside it; e.g. 45000 becomes 45 then 30, 2000 becomes 2 then 5, and
			// 7500 becomes 7.
			int nTimeSec = AppReg.Instance.HideFormFadingTimeout / 1000;
			nTimeSec = Math.Min(nTimeSec, Decimal.ToInt32(this.numericUpDown1.Maximum));
			nTimeSec = Math.Max(nTimeSec, Decimal.ToInt32(this.numericUpDown1.Minimum));
			this.numericUpDown1.Value = nTimeSec;

			// Becomes true only after every control has been filled from the stored settings.
			m_bOnLoadDone = true;
		}

		/// <summary>
		/// Only ever clears search boxes and never checks one, so a column whose show box is
		/// unchecked cannot end up searchable when OK is pressed.
		/// </summary>
		private void SyncShowAndSearchFieldsCheckBoxes()
		{
			if (chkBox_showName.Checked == false) this.chkBox_searchName.Checked = false;
			if (chkBox_showSurname.Checked == false) this.chkBox_searchSurname.Checked = false;
			if (chkBox_showPhone.Checked == false) this.chkBox_searchPhone.Checked = false;
			if (chkBox_showMobile.Checked == false) this.chkBox_searchMobile.Checked = false;
			if (chkBox_showMobile.Checked == false) this.chkBox_searchMobile.Checked = false;
			if (chkBox_showEmail.Checked == false) this.chkBox_searchEmail.Checked = false;
			if (chkBox_showFax.Checked == false) this.chkBox_searchFax.Checked = false;
			if (chkBox_showOffice.Checked == false) this.chkBox_searchOffice.Checked = false;
			if (chkBox_showDepartment.Checked == false) this.chkBox_searchDepartment.Checked = false;
			if (chkBox_showTitle.Checked == false) this.chkBox_searchTitle.Checked = false;
			if (chkBox_showNotes.Checked == false) this.chkBox_searchNotes.Checked = false;
			if (chkBox_showCoreID.Checked == false) this.chkBox_searchCoreID.Checked = false;
			if (chkBox_showEmployeeID.Checked == false) this.chkBox_searchEmployeeID.Checked = false;
		}

		/// <summary>
		/// Shared by all show and search checkboxes, so a change to any of them re-checks every
		/// pair, not just the one that changed.
		/// </summary>
		private void ChkBox_ShowOrSearch_CheckedChanged(object sender, System.EventArgs e)
		{
			this.SyncShowAndSearchFieldsCheckBoxes();
		}

		#endregion

		private bool m_bOnLoadDone = false;
		/// <summary>
		/// Layout state for SetGui: the X of the show and search columns, the Y of the next free
		/// row and the row spacing, all filled in by frmSettings_Load.
		/// </summary>
		private int showColX;
		private int searchColX;
		private int rowGuiY;
		private int rowGuiGap;
		private void Form_W_TextChanged(object sender, System.EventArgs e)
		{
		}
	}
}
