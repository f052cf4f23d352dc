/*
 * Builds, in code, a fixed-size dialog with two labelled text boxes and OK and Cancel buttons. The
 * caller shows it, waits for it to close, checks DialogResult for OK and only then reads UserName
 * and Password.
 */
using System.Drawing;
using System.Windows.Forms;

namespace ADFinder.ADServices
{
	/// <summary>Asks for the user name and password to sign in to the directory with.</summary>
	public class LoginForm : Form
	{
		private TextBox txtUserName;
		private TextBox txtPassword;
		private Button btnOK;
		private Button btnCancel;

		public LoginForm()
		{
			txtUserName = AddField("User name", 10);
			txtPassword = AddField("Password", 40);
			// Only the display is masked; Password still returns the typed text.
			txtPassword.UseSystemPasswordChar = true;

			btnOK = new Button();
			btnOK.Text = "OK";
			btnOK.Location = new Point(154, 75);
			// OK sets DialogResult before closing so a closed handler can tell it from Cancel,
			// whose handler only closes and leaves DialogResult as it was.
			btnOK.Click += delegate { DialogResult = DialogResult.OK; Close(); };
			btnCancel = new Button();
			btnCancel.Text = "Cancel";
			btnCancel.Location = new Point(235, 75);
			btnCancel.Click += delegate { Close(); };

			Controls.Add(btnOK);
			Controls.Add(btnCancel);
			AcceptButton = btnOK;
			CancelButton = btnCancel;
			FormBorderStyle = FormBorderStyle.FixedDialog;
			ClientSize = new Size(320, 110);
			StartPosition = FormStartPosition.CenterScreen;
			Text = "Sign in to the directory";
		}

		/// <summary>
		/// Adds a label at x 10 and a box at x 90 on the same row, with the label three pixels
		/// lower so its text lines up with the box's text. For "Password" at 40, the label goes at
		/// (10,43) and the box at (90,40). The box is returned so the caller can keep it.
		/// </summary>
		private TextBox AddField(string text, int y)
		{
			Label label = new Label();
			label.Text = text;
			label.Location = new Point(10, y + 3);
			label.AutoSize = true;
			TextBox box = new TextBox();
			box.Location = new Point(90, y);
			box.Width = 220;
			Controls.Add(label);
			Controls.Add(box);
			return box;
		}

		public string UserName
		{
			get { return txtUserName.Text; }
		}

		public string Password
		{
			get { return txtPassword.Text; }
		}
	}
}
