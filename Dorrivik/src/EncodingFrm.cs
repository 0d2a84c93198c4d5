/*
 * Defines the encoding window: a priority choice, an info line, a status label and a read-only
 * output box filling the rest. It also holds the job state and native handles that EncSub, GInfo
 * and CHandle share. WriteToOutputBox appends the child's output, and GetHwndFromPid finds the
 * child's window for pipe mode.
 */
using System;
using System.Diagnostics;
using System.Drawing;
using System.Windows.Forms;
using Microsoft.Win32.SafeHandles;

namespace Dorrivik
{
	public partial class EncodingFrm : Form
	{
		public ComboBox PriorityComboBox = new ComboBox();

		public Label PositionDurationLabel = new Label();

		public TextBox InfoTextBox = new TextBox();

		public TextBox OutputTextBox = new TextBox();

		public Timer TimeElapsedTimer = new Timer();

		public string CMDLNSTR;

		/// <summary>
		/// Row of the main queue list whose sub-items EncSub reads; it defaults to 0.
		/// </summary>
		public int EncindexI;

		public bool PipeMode;

		public string MTCAP;

		/// <summary>
		/// EncSub compares this against ", 1/2 Pass" exactly to detect the first pass.
		/// </summary>
		public string EncPassStr;

		private SafeFileHandle InputHandle_EI;

		private SafeFileHandle OutputHandle_EI;

		private IntPtr ProcessHandle_EI;

		private IntPtr ThreadHandle_EI;

		private long ProcessID_EI;

		/// <summary>
		/// Main window handle of the child, 0 until found.
		/// </summary>
		private long HWNDV;

		public EncodingFrm()
		{
			Text = "Encoding";
			ClientSize = new Size(640, 400);
			PriorityComboBox.DropDownStyle = ComboBoxStyle.DropDownList;
			PriorityComboBox.Items.AddRange(new object[6] { "Idle", "Below Normal", "Normal", "Above Normal", "High", "Realtime" });
			// Index 2 is Normal, matching the fallback used when no valid index is chosen.
			PriorityComboBox.SelectedIndex = 2;
			PositionDurationLabel.AutoSize = true;
			InfoTextBox.ReadOnly = true;
			InfoTextBox.Width = 300;
			OutputTextBox.Multiline = true;
			OutputTextBox.ReadOnly = true;
			OutputTextBox.ScrollBars = ScrollBars.Both;
			OutputTextBox.Dock = DockStyle.Fill;
			FlowLayoutPanel TopPanel = new FlowLayoutPanel();
			TopPanel.Dock = DockStyle.Top;
			TopPanel.AutoSize = true;
			TopPanel.Controls.AddRange(new Control[3] { PriorityComboBox, InfoTextBox, PositionDurationLabel });
			Controls.Add(OutputTextBox);
			Controls.Add(TopPanel);
		}

		public void WriteToOutputBox(string Text)
		{
			OutputTextBox.AppendText(Text);
		}

		/// <summary>
		/// Returns 0 both when the process has no main window and when it can no longer be found,
		/// so callers treat 0 as "not yet known".
		/// </summary>
		private long GetHwndFromPid(int pid)
		{
			try
			{
				return Process.GetProcessById(pid).MainWindowHandle.ToInt64();
			}
			catch (Exception)
			{
				return 0L;
			}
		}
	}
}
