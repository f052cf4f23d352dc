using System;
using System.Collections;
using System.DirectoryServices;
using System.Windows.Forms;

using ADFinder.DBS;

namespace ADFinder.ADServices
{
	/// <summary>
	/// The user's own entry in the first Active Directory domain of the settings, one row an
	/// attribute with its value. OK writes the changed values to the directory.
	/// </summary>
	public class PersonalDetailsForm : Form
	{
		private DataGridView gridDetails;
		private Label lblState;
		private Button btnOK;
		private Button btnCancel;

		private SearchResult m_user;
		private DictionaryStringList m_values;

		public PersonalDetailsForm()
		{
			InitializeComponent();
			Load += delegate
			{
				if (AppReg.Instance.AD_IsLoginRequired)
					AskForLogin();
				else
					ShowDetails();
			};
		}

		private void InitializeComponent()
		{
			gridDetails = new DataGridView();
			gridDetails.Dock = DockStyle.Fill;
			gridDetails.AllowUserToAddRows = false;
			gridDetails.AllowUserToDeleteRows = false;
			gridDetails.RowHeadersVisible = false;
			gridDetails.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
			gridDetails.Columns.Add("Attribute", "Attribute");
			gridDetails.Columns.Add("Value", "Value");
			gridDetails.Columns[0].ReadOnly = true;

			lblState = new Label();
			lblState.Dock = DockStyle.Top;
			lblState.AutoSize = true;

			btnOK = new Button();
			btnOK.Text = "OK";
			btnOK.Enabled = false;
			btnOK.Click += new EventHandler(btnOK_Click);
			btnCancel = new Button();
			btnCancel.Text = "Cancel";
			btnCancel.Click += delegate { Close(); };

			FlowLayoutPanel panelButtons = new FlowLayoutPanel();
			panelButtons.Dock = DockStyle.Bottom;
			panelButtons.AutoSize = true;
			panelButtons.FlowDirection = FlowDirection.RightToLeft;
			panelButtons.Controls.Add(btnCancel);
			panelButtons.Controls.Add(btnOK);

			Controls.Add(gridDetails);
			Controls.Add(lblState);
			Controls.Add(panelButtons);
			CancelButton = btnCancel;
			ClientSize = new System.Drawing.Size(420, 380);
			StartPosition = FormStartPosition.CenterScreen;
			Text = "Personal details";
		}

		/// <summary>
		/// The first domain the sync reads, as an LDAP path; null for "Default", which ADServices
		/// looks up itself. Empty when the settings name no domain.
		/// </summary>
		private static string GetDomainPath()
		{
			foreach (DictionaryEntry source in AppReg.Instance.htRemoteDataSources)
			{
				string domain = source.Value.ToString().Trim();
				if (source.Key.ToString().Contains("AD_DOMAIN") && domain.Length > 0)
					return domain.Equals("Default", StringComparison.OrdinalIgnoreCase) ? null : RemoteAD.GetLDAPConnString(domain);
			}
			return string.Empty;
		}

		private void AskForLogin()
		{
			LoginForm login = new LoginForm();
			login.FormClosed += delegate
			{
				if (login.DialogResult == DialogResult.OK && ADServices.SetUserAndPassword(login.UserName, login.Password))
					ShowDetails();
				else
					Close();
			};
			login.Show(this);
		}

		/// <summary>
		/// Finds the user and lists the attributes the sync maps to a local column, or all of the
		/// entry's attributes when the settings ask for all.
		/// </summary>
		private void ShowDetails()
		{
			string adPath = GetDomainPath();
			if (adPath == string.Empty)
			{
				lblState.Text = "No Active Directory domain is set.";
				return;
			}
			DictionaryStringList wanted = null;
			if (AppReg.Instance.IsGetAllUserInfoFields == 0)
			{
				wanted = new DictionaryStringList();
				foreach (RemoteDbConfig.TblColumnsConfig.TblColInfoItem item in RemoteDbConfig.Inst.tblColumnsConfig.GetList())
					if (item.local_dbsColName != "''")
						wanted[item.ad_dbsColName] = string.Empty;
			}
			m_values = ADServices.GetCurrentUserProperties(adPath, wanted, AppReg.Instance.AD_IsLoginRequired, ref m_user);
			if (m_values == null)
			{
				lblState.Text = ADServices.LastErrorMsg;
				return;
			}
			foreach (string name in (wanted ?? m_values).Keys)
				gridDetails.Rows.Add(name, Value(name));
			btnOK.Enabled = true;
		}

		private string Value(string name)
		{
			return m_values.ContainsKey(name) ? m_values[name] : string.Empty;
		}

		private void btnOK_Click(object sender, EventArgs e)
		{
			gridDetails.EndEdit();
			DictionaryStringList changed = new DictionaryStringList();
			foreach (DataGridViewRow row in gridDetails.Rows)
			{
				string name = (string)row.Cells[0].Value;
				string value = Convert.ToString(row.Cells[1].Value);
				if (value != Value(name))
					changed.Add(name, value);
			}
			// SetUserInfo tells the user itself what it could not write.
			if (changed.Count > 0 && !ADServices.SetUserInfo(m_user, changed))
				return;
			DialogResult = DialogResult.OK;
			Close();
		}
	}
}
