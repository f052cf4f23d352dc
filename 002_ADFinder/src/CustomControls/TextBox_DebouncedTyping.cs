/*
 * A TextBox that holds back its TextChanged event until typing pauses. Each edit restarts a
 * WinForms timer, and only the timer's tick raises the event, so a burst of keystrokes gives one
 * notification. Nothing is raised at all until EnableControl has been called. Two child labels sit
 * over the text area: a grey "Type to Search" placeholder shown while the box is empty, and a
 * message overlay that BackgroundMessageText shows while it makes the box read-only. On each
 * resize outside the designer, the font is rescaled by a factor from GuiHelper.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using ADFinder;
using ADFinder.Utils;

namespace ADFinder.CustomControls
{
	/// <summary>
	/// Summary description for TextBox_DebouncedTyping.
	/// </summary>
	public class TextBox_DebouncedTyping : System.Windows.Forms.TextBox
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		private System.Windows.Forms.Timer debounceTimer = new System.Windows.Forms.Timer();
		/// <summary>
		/// Debounce delay in milliseconds; the timer counts this down again after every edit.
		/// </summary>
		private int m_debounceTypingInterval = 200;
		
		private System.Windows.Forms.Label lbl_BackgroundText;
		private System.Windows.Forms.Label lbl_BackgroundMsgText;
		/// <summary>
		/// -1 means no scale factor has been applied yet, so the first resize always counts as a
		/// change.
		/// </summary>
		private float m_lastFontScaleFactor = -1;
		/// <summary>
		/// -1 until the first resize captures the starting font size; all later scaling starts from
		/// it.
		/// </summary>
		private float m_originalFontSize = -1;
		private bool m_OnTextChanged_BlankTextEnabled = false;
		/// <summary>
		/// Stays false until EnableControl; both OnTextChanged and the timer tick return early, so
		/// no TextChanged reaches subscribers before then.
		/// </summary>
		private bool m_enableControl = false;
	

		public TextBox_DebouncedTyping()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();

			// Create Timer
			debounceTimer.Interval = m_debounceTypingInterval;
			debounceTimer.Tick += new EventHandler(debounceTimer_Tick);
			debounceTimer.Enabled = false;

			// Create Background Label.
			lbl_BackgroundText = new System.Windows.Forms.Label();
			// The placeholder is nudged one pixel right and made one pixel narrower to keep clear
			// of the border. It uses the size the box has at construction time.
			lbl_BackgroundText.Left += 1;
			lbl_BackgroundText.Width = Width - 1;
			lbl_BackgroundText.Height = Height;
			lbl_BackgroundText.AutoSize = true;
			lbl_BackgroundText.Text = "Type to Search";
			lbl_BackgroundText.ForeColor = Color.FromArgb(170, 170, 170);
			lbl_BackgroundText.Visible = false;
		
			// Add Background Label.
			Controls.Add(lbl_BackgroundText);

			// Control to display textbox based message and input is disable.
			lbl_BackgroundMsgText = new System.Windows.Forms.Label();
			lbl_BackgroundMsgText.Width = Width;
			lbl_BackgroundMsgText.Height = Height;
			lbl_BackgroundMsgText.AutoSize = false;
			lbl_BackgroundMsgText.ForeColor = Color.Black;
			lbl_BackgroundMsgText.BackColor = Color.White;
			lbl_BackgroundMsgText.Visible = false;
			Controls.Add(lbl_BackgroundMsgText);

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
			// TextBox_DebouncedTyping
			// 
			this.Resize += new System.EventHandler(this.TextBox_DebouncedTyping_Resize);
			this.ResumeLayout(false);

		}
		#endregion

		public int DebounceTypingInterval 
		{ 
			get 
			{ 
				return m_debounceTypingInterval; 
			}

			set
			{ 
				// WinForms Timer.Interval rejects values below 1, so smaller requests are clamped
				// to 1 ms.
				m_debounceTypingInterval = Math.Max(1, value);
				debounceTimer.Interval   = m_debounceTypingInterval;
			
			}
		}

		[System.ComponentModel.Description("Set if edit control invoke OnTextChanged() event when Text is blank")]
		public bool OnBlankTextChangedEnable 
		{ 
			get 
			{ 
				return m_OnTextChanged_BlankTextEnabled; 
			}

			set
			{ 
				m_OnTextChanged_BlankTextEnabled = value;
			}
		}

		//Set the background message in textArea and disable any input with message.
		public void BackgroundMessageText(String text, Color textColor, Boolean bEnableEdit)
		{
			lbl_BackgroundMsgText.ForeColor = textColor;
			lbl_BackgroundMsgText.Width = Width;
			lbl_BackgroundMsgText.Height = Height;
			// The overlay shows, and input is blocked, only while editing is disabled. When
			// editing is re-enabled, the placeholder returns only if the box is empty.
			lbl_BackgroundMsgText.Visible  = !bEnableEdit;
			ReadOnly = !bEnableEdit;
			
			lbl_BackgroundMsgText.Text = text;
			if (bEnableEdit)
			{
				lbl_BackgroundText.Visible = Text.Length == 0;
			}
		}
		public void EnableControl() 
		{
			m_enableControl = true;
		}





		/// <summary>
		/// Only the tick calls base.OnTextChanged for non-empty text, so subscribers never see
		/// single keystrokes. Stop then Start resets the countdown: with a 200 ms interval, typing
		/// "abc" 100 ms apart raises one event about 200 ms after the "c". For empty text, the
		/// event is raised at once when OnBlankTextChangedEnable is set, and because the timer was
		/// already restarted, the tick raises it again later.
		/// </summary>
		protected override void OnTextChanged(EventArgs e)
		{
			if (m_enableControl == false) 
				return;

			//restart the timer.
			if (AppLogger.LoggerTraceLevel == 1000) 
			{
				String szLog = "OnTextChanged+++ :'" + Text + "'" + tickDelta();
				AppLogger.LogMsgInfo1000(szLog);
			}
			debounceTimer.Stop();
			debounceTimer.Start();
			if (AppLogger.LoggerTraceLevel == 1000) 
			{
				String szLog = "OnTextChanged--- :" + tickDelta();
				AppLogger.LogMsgInfo1000(szLog);
			}

			if (Text.Length == 0) 
			{
				lbl_BackgroundText.Visible = true;
				lbl_BackgroundMsgText.Visible = false;
				if (m_OnTextChanged_BlankTextEnabled)
					base.OnTextChanged(e);
			}
			else if (lbl_BackgroundText.Visible)
			{
				lbl_BackgroundText.Visible = false;
			}
		}


		private int lastTick = 0;
		/// <summary>
		/// Returns the milliseconds since the previous call and is used only in trace logs. The
		/// first call measures from zero.
		/// </summary>
		private int tickDelta() 
		{
			int ret =  System.Environment.TickCount - lastTick;
			lastTick = System.Environment.TickCount;
			return ret;
		}

		/// <summary>
		/// Stopping the timer here makes it fire once per pause. The tick's own EventArgs are
		/// passed on as the TextChanged args.
		/// </summary>
		private void debounceTimer_Tick(object sender, System.EventArgs e)
		{
			if (m_enableControl == false) 
				return;
			
			if (AppLogger.LoggerTraceLevel == 1000) 
			{
				String szLog = "debounceTimer_Tick+++" + tickDelta();
				AppLogger.LogMsgInfo1000(szLog);
			}

			debounceTimer.Stop();
			base.OnTextChanged(e);
			if (AppLogger.LoggerTraceLevel == 1000) 
			{
				String szLog = "debounceTimer_Tick---" + tickDelta();
				AppLogger.LogMsgInfo1000(szLog);
			}

		}

		private void TextBox_DebouncedTyping_Resize(object sender, System.EventArgs e)
		{
			// Skipped in design mode so the designer keeps the font it was given.
			if (DesignMode == false)
				ScaleFontSize();
		}

		private void ScaleFontSize() 
		{
			float fontSizeScaleFactor = GuiHelper.GetFontSizeScaleFactor(this);


			if (m_originalFontSize == -1)
				m_originalFontSize = Font.Size;

			// The Font is rebuilt only when the factor changes. Example: an original size of 8.25
			// with a factor of 1.5 gives 12.375 pt, always from the original size, so scaling
			// never compounds.
			if (m_lastFontScaleFactor != fontSizeScaleFactor)
			{
				
				m_lastFontScaleFactor = fontSizeScaleFactor;
				if (fontSizeScaleFactor != 1)
					Font = new Font(Font.FontFamily, m_originalFontSize * fontSizeScaleFactor, 
						Font.Style, GraphicsUnit.Point);
			}
		}



	}
}
