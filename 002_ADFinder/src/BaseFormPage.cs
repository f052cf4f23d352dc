/*
 * Base form for settings pages: it keeps an optional form name and an init flag, and offers
 * virtual OK, Apply and changed-check hooks that report true unless a page supplies its own.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using ADFinder.CustomControls;

using System.Data.SqlClient;
using System.Net.Sockets;


namespace ADFinder
{
	public class BaseFormPage : ExControls.RoundCornerForm
	{
		private System.ComponentModel.Container components;
		private string m_szFormName;

		protected bool m_bIsInit = false;
		public bool IsInit
		{
			get
			{
				return m_bIsInit;
			}
			set
			{
				m_bIsInit = value;
			}
		}

		public BaseFormPage()
		{
			InitializeComponent();		
		}

		public BaseFormPage(string szFormName)
		{
			InitializeComponent();	

			m_szFormName = szFormName;
		}
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
		}

		/// <summary>
		/// A page that supplies no own version reports success here, and IsSettingChanged likewise
		/// always reports a change.
		/// </summary>
		public virtual bool ProcessButtonOK() { return true; }
		public virtual bool ProcessButtonApply() { return true; }

		public virtual bool IsSettingChanged()	{ return true; }

		public string FormName() { return m_szFormName; }

		private void BaseFormPage_Load(object sender, System.EventArgs e)
		{
		}
	}
}
