/*
 * Keeps one tray window for searching the local copy of the directory, its result grid and the
 * sync state. The constructor builds the controls, then applies the theme and saved bounds, then
 * builds the grid columns, before any search can run. Each Search fills gridResult and m_gridRows
 * together, so a grid row index is also an index into m_gridRows for the hover card and the
 * double-click. Sync messages raised on another thread are passed to the UI thread with
 * BeginInvoke and shown by ShowSyncState. Losing focus starts timerHide; its tick starts
 * timerFade, which lowers Opacity until HideForm runs.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

using ADFinder.CustomControls;
using ADFinder.DBS;
using ADFinder.Features;
using ADFinder.AppForm;
using ADFinder.SETTING_V1;
using ADFinder.Utils;
using EnhancedControls;

namespace ADFinder
{
	/// <summary>
	/// The search window of the tray program: a search box over the local copy of the directory,
	/// the result grid, and the sync state. It hides when it loses focus and comes back on a click
	/// of the tray icon.
	/// </summary>
	public class frmMain : ExControls.RoundCornerForm
	{
		/// <summary>
		/// Set by each constructor call, so it holds the last window built; the static
		/// ApplicationExceptionUserMessage reaches the UI through it.
		/// </summary>
		private static frmMain m_instance;

		private System.ComponentModel.IContainer components;
		public NotifyIcon notifyIcon1;
		private ContextMenuStrip m_menu;
		private GradientPanel panelTop;
		private GradientPanel panelMiddle;
		private GradientPanel panelBottom;
		private TransparentLabel lblFormTitle;
		private TransparentImage imgFormTitle;
		private EnhancedGlassButton.GlassButton btnHide;
		private Button btnMenu;
		private TextBox_DebouncedTyping txtSearch;
		private MyGridTable gridResult;
		private Label lblFound;
		private Label lblSyncState;
		private ProgressBar barSyncProgress;
		private Timer timerHide;
		private Timer timerFade;

		private LocalDbsSearcher m_searcher;
		private InterProcessNotifications m_interProcessNotifications;
		/// <summary>
		/// Local column name behind each grid column, by grid column index; BuildGridColumns fills
		/// it in the same order as the columns it adds, and Search reads cell values through it.
		/// </summary>
		private string[] m_gridDbsColNames = new string[0];
		/// <summary>
		/// The DataRow behind each grid row, in grid order; Search clears and refills it together
		/// with the grid, so the two stay the same length.
		/// </summary>
		private List<DataRow> m_gridRows = new List<DataRow>();
		/// <summary>
		/// Row whose card is showing, or -1 for none; it lets MouseMove skip showing the card again
		/// while the pointer stays on one row.
		/// </summary>
		private int m_cardRowIndex = -1;
		private string m_formTitleUrl;
		/// <summary>
		/// Counts SyncInProgress messages to cycle the trailing dots of the sync line.
		/// </summary>
		private int m_syncAnimatorStep;
		/// <summary>
		/// Set once by Shutdown; after that, further Shutdown calls and late sync messages do
		/// nothing.
		/// </summary>
		private bool m_bShutdown;

		public frmMain()
		{
			m_instance = this;
			InitializeComponent();
			ApplyTheme();
			SetFormBounds();
			BuildGridColumns();

			m_searcher = new LocalDbsSearcher();
			m_searcher.Caller = this;

			txtSearch.DebounceTypingInterval = AppReg.Instance.TextTypingStartSearchTimeout;
			txtSearch.EnableControl();

			m_interProcessNotifications = new InterProcessNotifications(this);
			SyncManager syncManager = SyncManager.CreateInstance();
			syncManager.SyncManagerMsg += new SyncManager.SyncManagerMsgEventHandler(OnSyncManagerMsg);
			// The sync thread may have told its first state before this window listened.
			ShowSyncState(new SyncManager.SyncMgrMsgEventArgs(syncManager.LocalDbsAreBusy
				? SyncManager.SyncMgrMsgEventArgs.MsgType.NoneOftheLocalDbsIsSynced
				: SyncManager.SyncMgrMsgEventArgs.MsgType.LocalDbsIsSyncedAndReady, -1));
		}

		/// <summary>
		/// Builds every control in code. The Settings and Personal details items exist only if
		/// IsAdmin or IsPersonalInfoUpdate is non-zero when the window is built. Within each
		/// container the Fill control is added first, because WinForms docks controls from the last
		/// one added to the first, so the Fill control takes the space the Top and Bottom ones
		/// leave.
		/// </summary>
		private void InitializeComponent()
		{
			components = new System.ComponentModel.Container();
			SuspendLayout();

			m_menu = new ContextMenuStrip(components);
			m_menu.Items.Add("Sync now", null, delegate { SyncManager.CreateInstance().RequestSyncProcess(); });
			m_menu.Items.Add("Export", null, delegate { ExportSearchResult(); });
			if (AppReg.Instance.IsAdmin != 0)
				m_menu.Items.Add("Settings", null, delegate { OpenSettings(); });
			if (AppReg.Instance.IsPersonalInfoUpdate != 0)
				m_menu.Items.Add("Personal details", null, delegate { OpenPersonalDetails(); });
			m_menu.Items.Add(new ToolStripSeparator());
			m_menu.Items.Add("Exit", null, delegate { Shutdown(false, false); });

			notifyIcon1 = new NotifyIcon(components);
			notifyIcon1.Text = "Corporate Directory";
			notifyIcon1.Icon = new Icon(GetType().Assembly.GetManifestResourceStream("ADFinder.ADFinder.ico"));
			notifyIcon1.ContextMenuStrip = m_menu;
			notifyIcon1.MouseClick += delegate(object sender, MouseEventArgs e)
			{
				if (e.Button == MouseButtons.Left)
					notifyIcon1_Click(sender, e);
			};
			notifyIcon1.Visible = true;

			panelTop = new GradientPanel();
			panelTop.Dock = DockStyle.Top;
			panelTop.Height = 40;

			lblFormTitle = new TransparentLabel();
			lblFormTitle.EnableLink = true;
			lblFormTitle.AutoSize = false;
			lblFormTitle.Size = new Size(260, 24);
			lblFormTitle.Click += delegate { OpenUrl(m_formTitleUrl); };
			imgFormTitle = new TransparentImage();
			imgFormTitle.Image = notifyIcon1.Icon.ToBitmap();

			btnHide = new EnhancedGlassButton.GlassButton();
			btnHide.Anchor = AnchorStyles.Top | AnchorStyles.Right;
			btnHide.Size = new Size(60, 24);
			btnHide.Text = "Hide";
			btnHide.Click += delegate { HideForm(); };

			btnMenu = new Button();
			btnMenu.Anchor = AnchorStyles.Top | AnchorStyles.Right;
			btnMenu.Size = new Size(30, 24);
			btnMenu.Text = "...";
			btnMenu.FlatStyle = FlatStyle.Flat;
			btnMenu.Click += delegate { m_menu.Show(btnMenu, new Point(0, btnMenu.Height)); };

			panelTop.Controls.Add(lblFormTitle);
			panelTop.Controls.Add(imgFormTitle);
			panelTop.Controls.Add(btnMenu);
			panelTop.Controls.Add(btnHide);

			panelMiddle = new GradientPanel();
			panelMiddle.Dock = DockStyle.Fill;
			panelMiddle.Padding = new Padding(8, 6, 8, 6);

			txtSearch = new TextBox_DebouncedTyping();
			txtSearch.Dock = DockStyle.Top;
			txtSearch.TextChanged += new EventHandler(txtSearch_TextChanged);

			gridResult = new MyGridTable();
			gridResult.Dock = DockStyle.Fill;
			gridResult.ReadOnly = true;
			gridResult.AllowUserToAddRows = false;
			gridResult.AllowUserToDeleteRows = false;
			gridResult.RowHeadersVisible = false;
			gridResult.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
			gridResult.BackgroundColor = Color.White;
			gridResult.MouseMove += new MouseEventHandler(gridResult_MouseMove);
			gridResult.MouseLeave += delegate { HideEmployeeCard(); };
			gridResult.CellDoubleClick += new DataGridViewCellEventHandler(gridResult_CellDoubleClick);

			lblFound = new Label();
			lblFound.Dock = DockStyle.Bottom;
			lblFound.Height = 18;
			lblFound.BackColor = Color.Transparent;

			panelMiddle.Controls.Add(gridResult);
			panelMiddle.Controls.Add(lblFound);
			panelMiddle.Controls.Add(txtSearch);

			panelBottom = new GradientPanel();
			panelBottom.Dock = DockStyle.Bottom;
			panelBottom.Height = 26;

			lblSyncState = new Label();
			lblSyncState.Location = new Point(8, 5);
			lblSyncState.AutoSize = true;
			lblSyncState.BackColor = Color.Transparent;
			lblSyncState.Text = "Local directory not ready";

			barSyncProgress = new ProgressBar();
			barSyncProgress.Anchor = AnchorStyles.Top | AnchorStyles.Right;
			barSyncProgress.Size = new Size(120, 14);
			barSyncProgress.Visible = false;

			panelBottom.Controls.Add(lblSyncState);
			panelBottom.Controls.Add(barSyncProgress);

			timerHide = new Timer(components);
			timerHide.Tick += new EventHandler(timerHide_Tick);
			timerFade = new Timer(components);
			timerFade.Interval = 50;
			timerFade.Tick += new EventHandler(timerFade_Tick);

			Controls.Add(panelMiddle);
			Controls.Add(panelTop);
			Controls.Add(panelBottom);
			ContextMenuStrip = m_menu;
			Text = "Corporate Directory";
			ShowInTaskbar = false;
			StartPosition = FormStartPosition.Manual;
			Deactivate += new EventHandler(frmMain_Deactivate);
			Activated += new EventHandler(frmMain_Activated);
			ResumeLayout(false);
		}

		#region Settings defaults read by Reg_UI

		/// <summary>"[text,url,x,y]": the title link of the window.</summary>
		public static string GetFormTitleLabelDefaultSetting()
		{
			return "[Corporate Directory," + AppConfig.urlCorpDir_portalSite + ",10,10]";
		}

		/// <summary>"[x,y,w,h]": the title image area of the window.</summary>
		public static string GetFormTitleImageDefaultSetting()
		{
			return "[280,4,32,32]";
		}

		#endregion

		/// <summary>
		/// Tells the user of a fault that does not stop the program, and logs it. Safe from any
		/// thread; the message is shown without blocking the caller.
		/// </summary>
		public static void ApplicationExceptionUserMessage(Exception ex, string szUserMessage)
		{
			AppLogger.LogMsgErr1(szUserMessage + "\r\n" + ex.ToString());
			frmMain form = m_instance;
			// Without a window, a handle or with a disposed window, the message is only logged,
			// because BeginInvoke needs a live handle.
			if (form != null && form.IsHandleCreated && !form.IsDisposed)
			{
				// BeginInvoke posts the box to the UI thread and returns at once, so the calling
				// thread goes on while the box is open.
				form.BeginInvoke(new MethodInvoker(delegate
				{
					MessageBox.Show(szUserMessage + "\n" + ex.Message, "Corporate Directory", MessageBoxButtons.OK, MessageBoxIcon.Warning);
				}));
			}
		}

		#region Theme and bounds

		/// <summary>
		/// Runs in the constructor before SetFormBounds. Colours come from the theme profile whose
		/// number AppReg holds; the title label's text, place and link and the title image's bounds
		/// come from AppReg's parsed settings.
		/// </summary>
		private void ApplyTheme()
		{
			AppUI.UI_ProfileBase profile = AppUI.Instance.GetProfile(AppReg.Instance.UI_THEME_PROFILE_NUM);

			panelTop.SetColors(profile.UI_THEME_TOP_START_COLOR, profile.UI_THEME_TOP_END_COLOR, profile.UI_THEME_TOP_SWITCH_POINT_PERCENT);
			panelTop.GlassStyleEnabled = profile.UI_THEME_TOP_GLASS_STYLE_ENB;
			panelTop.GlassGlowEnabled = profile.UI_THEME_GLASS_GLOW_ENB;
			panelTop.GlassGlowColor = profile.UI_THEME_GLASS_GLOW_COLOR;

			panelMiddle.SetColors(profile.UI_THEME_MIDDLE_START_COLOR, profile.UI_THEME_MIDDLE_END_COLOR, profile.UI_THEME_MIDDLE_SWITCH_POINT_PERCENT);

			panelBottom.SetColors(profile.UI_THEME_BOTTOM_START_COLOR, profile.UI_THEME_BOTTOM_END_COLOR, profile.UI_THEME_BOTTOM_SWITCH_POINT_PERCENT);
			panelBottom.GlassStyleEnabled = profile.UI_THEME_BOTTOM_GLASS_STYLE_ENB;
			panelBottom.GlassGlowEnabled = profile.UI_THEME_GLASS_GLOW_ENB;
			panelBottom.GlassGlowColor = profile.UI_THEME_GLASS_GLOW_COLOR;

			// The side border shows the middle colour around the bands.
			Padding = profile.UI_THEME_SIDE_BORDER_ENB ? new Padding(3, 0, 3, 0) : Padding.Empty;
			BackColor = profile.UI_THEME_MIDDLE_END_COLOR;

			lblFormTitle.ForeColor = profile.UI_THEME_TITLE_COLOR;
			lblFormTitle.Font = new Font(Font.FontFamily, 11f, profile.UI_THEME_TITLE_FONT_STYLE);
			lblSyncState.ForeColor = profile.UI_THEME_TITLE_COLOR;
			lblFound.ForeColor = profile.UI_THEME_TITLE_COLOR;

			btnHide.BackColor = profile.UI_THEME_HIDE_BUTTON_BACK_COLOR;
			btnHide.ForeColor = profile.UI_THEME_HIDE_BUTTON_FORE_COLOR;
			btnHide.ForeColorActive = profile.UI_THEME_HIDE_BUTTON_FORE_COLOR;
			btnHide.Font = new Font(Font.FontFamily, 8f, profile.UI_THEME_HIDE_BUTTON_FONT_STYLE);
			btnHide.CornerRadius = profile.UI_THEME_HIDE_BUTTON_CORNER_RADIUS;
			btnHide.GlowColor = profile.UI_THEME_HIDE_BUTTON_GLOW_COLOR;
			btnHide.InnerBorderEnable = profile.UI_THEME_HIDE_BUTTON_INNER_BORDER_ENB;
			btnHide.InnerBorderColor = profile.UI_THEME_HIDE_BUTTON_INNER_BORDER_COLOR;
			btnHide.OuterBorderEnable = profile.UI_THEME_HIDE_BUTTON_OUTER_BORDER_ENB;
			btnHide.OuterBorderColor = profile.UI_THEME_HIDE_BUTTON_OUTER_BORDER_COLOR;

			Reg_Base.LinkLabelInfo title = AppReg.Instance.FormTitleLabel;
			lblFormTitle.TextPanel = title.labelText ?? string.Empty;
			lblFormTitle.Location = new Point(title.labelOffset_X, title.labelOffset_Y);
			// May be null or empty; OpenUrl then does nothing when the title is clicked.
			m_formTitleUrl = title.labelUrlLink;

			Reg_Base.ImageInfo image = AppReg.Instance.FormTitleImage;
			imgFormTitle.Bounds = new Rectangle(image.ImageOffset_X, image.ImageOffset_Y, image.ImageOffset_W, image.ImageOffset_H);
		}

		/// <summary>
		/// A saved rectangle narrower than 300, lower than 200 or off the desktop is replaced. Its
		/// size grows to at least FormSize.Normal wide and 400 high, and it is placed 10 px in from
		/// the bottom right of the primary working area. For example, on a 1920x1040 working area a
		/// W x 400 result goes to (1910 - W, 630).
		/// </summary>
		private void SetFormBounds()
		{
			Rectangle rect = AppReg.Instance.UiForm_Rect;
			if (rect.Width < 300 || rect.Height < 200 || !GuiHelper.IsRectVisibleInDektopArea(rect.X, rect.Y, rect.Width, rect.Height))
			{
				Rectangle area = Screen.PrimaryScreen.WorkingArea;
				rect.Size = new Size(Math.Max(rect.Width, (int)Common.FormSize.Normal), Math.Max(rect.Height, 400));
				rect.Location = new Point(area.Right - rect.Width - 10, area.Bottom - rect.Height - 10);
			}
			Bounds = rect;
			// These places are worked out from the panel widths once Bounds is set; their Right
			// anchors then keep them in place as the form is resized.
			btnHide.Location = new Point(panelTop.Width - btnHide.Width - 10, 8);
			btnMenu.Location = new Point(btnHide.Left - btnMenu.Width - 6, 8);
			barSyncProgress.Location = new Point(panelBottom.Width - barSyncProgress.Width - 10, 6);
		}

		/// <summary>Keeps the window's place and size for the next start.</summary>
		public override void OnFormSizeChange()
		{
			AppReg.Instance.UiForm_Rect = Bounds;
		}

		#endregion

		#region Search

		/// <summary>The grid shows the columns marked shown, in their UI order.</summary>
		private void BuildGridColumns()
		{
			// Only items with bShow count, sorted by uiColOrder. List.Sort is not stable, so two
			// items with the same order may come out either way round.
			List<LocalDbConfig.TblColumnsConfig.TblColInfoItem> shown = new List<LocalDbConfig.TblColumnsConfig.TblColInfoItem>();
			foreach (LocalDbConfig.TblColumnsConfig.TblColInfoItem item in LocalDbConfig.Inst.tblColumnsConfig.GetList())
				if (item.bShow)
					shown.Add(item);
			shown.Sort(delegate(LocalDbConfig.TblColumnsConfig.TblColInfoItem a, LocalDbConfig.TblColumnsConfig.TblColInfoItem b) { return a.uiColOrder.CompareTo(b.uiColOrder); });

			string[] uiNames = new string[shown.Count];
			m_gridDbsColNames = new string[shown.Count];
			for (int i = 0; i < shown.Count; i++)
			{
				uiNames[i] = shown[i].uiColName;
				m_gridDbsColNames[i] = shown[i].dbsColName;
			}
			// uiNames and m_gridDbsColNames share one index, so grid column i shows local column
			// m_gridDbsColNames[i].
			gridResult.AddColumns(uiNames);
		}

		private void txtSearch_TextChanged(object sender, EventArgs e)
		{
			Search(txtSearch.Text);
		}

		/// <summary>Runs FindUser and fills the grid with what it found.</summary>
		public void Search(string searchString)
		{
			try
			{
				// FindUser runs before anything is cleared; if it throws, the catch below empties
				// the grid instead.
				DataView view = m_searcher.FindUser(searchString);
				HideEmployeeCard();
				gridResult.Rows.Clear();
				m_gridRows.Clear();
				// Worked out once per search: a configured column that is missing from the result
				// table shows blank rather than throwing on row[name].
				bool[] inTable = Array.ConvertAll(m_gridDbsColNames, name => view.Table.Columns.Contains(name));
				foreach (DataRowView row in view)
				{
					m_gridRows.Add(row.Row);
					string[] values = new string[m_gridDbsColNames.Length];
					for (int i = 0; i < values.Length; i++)
						values[i] = inTable[i] ? row[m_gridDbsColNames[i]].ToString() : string.Empty;
					gridResult.AddRow(values);
				}
				// The count is the searcher's own figure, not the number of rows added here.
				lblFound.Text = m_searcher.ViewNumOfUsersFound + " found";
			}
			catch (Exception ex)
			{
				// Any failure is only logged; the user sees an empty grid and "0 found".
				AppLogger.LogMsgErr1("frmMain.cs: Search: " + ex.ToString());
				gridResult.Rows.Clear();
				m_gridRows.Clear();
				lblFound.Text = "0 found";
			}
		}

		public int GridRowCount
		{
			get { return gridResult.Rows.Count; }
		}

		private void ExportSearchResult()
		{
			DataTable table;
			try
			{
				// If reading LastSearchTable throws, Export does nothing and shows no message.
				table = m_searcher.LastSearchTable;
			}
			catch
			{
				return;
			}
			using (SaveFileDialog dlg = new SaveFileDialog())
			{
				dlg.Filter = "CSV files (*.csv)|*.csv";
				dlg.FileName = "CorporateDirectory.csv";
				if (dlg.ShowDialog(this) == DialogResult.OK)
					new RemoteExcel(null).ExportTableToFile_CVS(table, dlg.FileName);
			}
		}

		/// <summary>
		/// The settings dialog changes the column items in place on OK; they are kept in AppReg
		/// and the grid and the search follow them at once.
		/// </summary>
		private void OpenSettings()
		{
			// Shown modeless and owned by this window, so timerHide_Tick keeps the window on
			// screen while the dialog is open.
			SettingMainPageForm dlg = new SettingMainPageForm();
			dlg.FormClosed += delegate
			{
				if (dlg.DialogResult == DialogResult.OK)
				{
					// The column list is saved, then the grid columns are rebuilt, and only then
					// does the search run again, so the rows fill columns that match
					// m_gridDbsColNames.
					LocalDbConfig.Inst.tblColumnsConfig.Save();
					BuildGridColumns();
					Search(txtSearch.Text);
				}
			};
			dlg.Show(this);
		}

		/// <summary>The user's own directory entry; the dialog's OK writes the changes.</summary>
		private void OpenPersonalDetails()
		{
			new ADServices.PersonalDetailsForm().Show(this);
		}

		#endregion

		#region Employee card and site

		/// <summary>All local columns of the found row, shown or not, by local column name.</summary>
		private Dictionary<string, string> GetGridRowValues(int rowIndex)
		{
			// Callers check rowIndex against m_gridRows first; the card gets every column of the
			// row, including those not shown in the grid.
			Dictionary<string, string> values = new Dictionary<string, string>();
			DataRow row = m_gridRows[rowIndex];
			foreach (DataColumn col in row.Table.Columns)
				values[col.ColumnName] = row[col].ToString();
			return values;
		}

		/// <summary>The card follows the row under the pointer; it is hidden off the rows.</summary>
		private void gridResult_MouseMove(object sender, MouseEventArgs e)
		{
			// HitTest gives -1 off the rows, for example over the header or the empty area. That
			// case and any index past m_gridRows hide the card.
			int rowIndex = gridResult.HitTest(e.X, e.Y).RowIndex;
			if (rowIndex == m_cardRowIndex)
				return;
			if (rowIndex < 0 || rowIndex >= m_gridRows.Count)
			{
				HideEmployeeCard();
				return;
			}
			m_cardRowIndex = rowIndex;
			// Hovering shows the card with the photo link; a double-click below opens the entry's
			// site link instead.
			EmployeeInfo.ShowInfo(this, EmployeeInfo.EmpUrl.EmpPhotoUrl, EmployeeInfo.siteBrowseMethod, GetGridRowValues(rowIndex));
		}

		private void HideEmployeeCard()
		{
			m_cardRowIndex = -1;
			EmployeeInfo.HidePhoto();
		}

		private void gridResult_CellDoubleClick(object sender, DataGridViewCellEventArgs e)
		{
			if (e.RowIndex < 0 || e.RowIndex >= m_gridRows.Count)
				return;
			EmployeeInfo.ShowInfo(this, EmployeeInfo.EmpUrl.EmpSiteUrl, EmployeeInfo.siteBrowseMethod, GetGridRowValues(e.RowIndex));
		}

		#endregion

		#region Show, hide and fade

		protected override void OnShown(EventArgs e)
		{
			base.OnShown(e);
			if (!AppReg.Instance.Sys_IsUserFirstSearchDone)
			{
				// The search box runs the search, as it does for what is typed.
				txtSearch.Text = AppReg.Instance.Sys_DefaultSearchString;
				// Set after the default text is in place, so later shows keep what the user typed.
				AppReg.Instance.Sys_IsUserFirstSearchDone = true;
			}
			txtSearch.Focus();
		}

		/// <summary>Called from the InterProcessNotifications thread too.</summary>
		public void notifyIcon1_Click(object sender, EventArgs e)
		{
			// Calls from another thread are posted back to this method on the UI thread and return
			// at once.
			if (InvokeRequired)
			{
				BeginInvoke(new EventHandler(notifyIcon1_Click), sender, e);
				return;
			}
			// Stopping both timers and restoring Opacity cancels a fade that is under way, so the
			// window comes back fully opaque.
			timerHide.Stop();
			timerFade.Stop();
			Opacity = 1;
			Show();
			// Set after Show so that a minimized window is restored.
			WindowState = FormWindowState.Normal;
			Activate();
			txtSearch.Focus();
		}

		private void HideForm()
		{
			timerHide.Stop();
			timerFade.Stop();
			Hide();
			// Reset after Hide, so the next Show does not start half faded.
			Opacity = 1;
		}

		private void frmMain_Deactivate(object sender, EventArgs e)
		{
			// Timer.Interval throws for values below 1, so a timeout setting of 0 or less becomes
			// 1 ms.
			timerHide.Interval = Math.Max(1, AppReg.Instance.HideFormFadingTimeout);
			timerHide.Start();
		}

		private void frmMain_Activated(object sender, EventArgs e)
		{
			timerHide.Stop();
			timerFade.Stop();
			Opacity = 1;
		}

		private void timerHide_Tick(object sender, EventArgs e)
		{
			// Stopped at once, so each loss of focus gives a single tick.
			timerHide.Stop();
			// A dialog of the window (settings) keeps it on screen.
			foreach (Form owned in OwnedForms)
				if (owned.Visible)
					return;
			timerFade.Start();
		}

		private void timerFade_Tick(object sender, EventArgs e)
		{
			// At 50 ms ticks and steps of 0.1, a fade from 1.0 takes about nine or ten ticks,
			// roughly half a second, before HideForm.
			if (Opacity > 0.1)
				Opacity -= 0.1;
			else
				HideForm();
		}

		#endregion

		#region Sync state

		/// <summary>Raised on the sync thread.</summary>
		private void OnSyncManagerMsg(object sender, SyncManager.SyncMgrMsgEventArgs args)
		{
			// BeginInvoke throws without a live handle, so messages that arrive while closing or
			// before the handle exists are dropped.
			if (m_bShutdown || IsDisposed || !IsHandleCreated)
				return;
			BeginInvoke(new MethodInvoker(delegate { ShowSyncState(args); }));
		}

		private void ShowSyncState(SyncManager.SyncMgrMsgEventArgs args)
		{
			// The bar is hidden on every message, so it stays on screen only while SyncInProgress
			// messages keep arriving with the bar setting on.
			barSyncProgress.Visible = false;
			switch (args.m_eMsgType)
			{
				case SyncManager.SyncMgrMsgEventArgs.MsgType.NoneOftheLocalDbsIsSynced:
					lblSyncState.Text = "Local directory not ready";
					break;
				case SyncManager.SyncMgrMsgEventArgs.MsgType.LocalDbsIsSyncedAndReady:
					string lastUpdate = string.Empty;
					try
					{
						// If reading the info fails, the line reads "Ready, updated " with no
						// date.
						lastUpdate = new LocalDbServices(LocalDbHandling.GetForegroundDbsName()).LocalDbsInfo.dbsLastUpdateTimeDate;
					}
					catch
					{
					}
					lblSyncState.Text = "Ready, updated " + lastUpdate;
					break;
				case SyncManager.SyncMgrMsgEventArgs.MsgType.AdDomainNotFound:
					lblSyncState.Text = "Domain not found";
					break;
				case SyncManager.SyncMgrMsgEventArgs.MsgType.AdDomainFound:
					lblSyncState.Text = "Domain found";
					break;
				case SyncManager.SyncMgrMsgEventArgs.MsgType.SyncInProgress:
					if (args.m_progressPercent < 0)		// the sync stopped: the line stays
						break;
					// ProgressBar.Value throws outside its default 0 to 100 range, so the figure
					// is clamped; for example, 130 shows as 100.
					int percent = Math.Max(0, Math.Min(100, args.m_progressPercent));
					if (AppReg.Instance.SyncProgressGuiBar != 0)
					{
						barSyncProgress.Value = percent;
						barSyncProgress.Visible = true;
					}
					string text = "Sync in progress " + percent + "%";
					if (AppReg.Instance.SyncProgressGuiAnimator != 0)
						text += new string('.', 1 + (m_syncAnimatorStep++ % 3));
					lblSyncState.Text = text;
					break;
			}
		}

		public string SyncStateText
		{
			get { return lblSyncState.Text; }
		}

		#endregion

		private static void OpenUrl(string url)
		{
			if (string.IsNullOrEmpty(url))
				return;
			try
			{
				// Process.Start opens the url with the shell's default handler; any failure is
				// only logged.
				System.Diagnostics.Process.Start(url);
			}
			catch (Exception ex)
			{
				AppLogger.LogMsgErr1("frmMain.cs: OpenUrl: " + ex.Message);
			}
		}

		/// <summary>
		/// Ends the program; called from the InterProcessNotifications thread too.
		/// </summary>
		public void Shutdown(bool bRestart, bool bExceptionInException)
		{
			// Requests from another thread are posted to the UI thread and return at once.
			if (InvokeRequired)
			{
				BeginInvoke(new Action<bool, bool>(Shutdown), bRestart, bExceptionInException);
				return;
			}
			if (m_bShutdown)
				return;
			m_bShutdown = true;
			// The inter-process thread stops first, so no new show or shutdown requests arrive
			// while the rest is torn down.
			m_interProcessNotifications.exitInterProcessThread();
			try
			{
				SyncManager.CreateInstance().Dispose();
			}
			catch (Exception ex)
			{
				AppLogger.LogMsgErr1("frmMain.cs: Shutdown: " + ex.Message);
			}
			// Hiding the icon before exiting removes it at once, rather than leaving it in the
			// tray until the pointer passes over it.
			notifyIcon1.Visible = false;
			m_searcher.Close();
			Application.Exit();
		}

		protected override void Dispose(bool disposing)
		{
			// components owns the menu, the tray icon and both timers.
			if (disposing && components != null)
				components.Dispose();
			base.Dispose(disposing);
		}
	}
}
