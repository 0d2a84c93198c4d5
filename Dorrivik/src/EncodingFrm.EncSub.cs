/*
 * Runs one encode job for the queue row at EncindexI. It either builds an ffmpeg command line from
 * that row's sub-items and the EncSetFrm and MainFrm settings, or in pipe mode runs the input path
 * itself as the program. The child starts with stdout and stderr sharing one anonymous pipe. GInfo
 * is then polled to copy whatever waits in that pipe into the output box, while UI messages are
 * pumped until the process exits. CHandle closes the process, thread and pipe handles afterwards,
 * working on the same handle fields EncSub set.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Diagnostics;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32.SafeHandles;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using Dorrivik.My;

namespace Dorrivik
{
	public partial class EncodingFrm : Form
	{
		/// <summary>
		/// Blocks the caller until the child exits. SSTV_In is appended to the per-input options,
		/// SSTV_Out follows CommandV, and a non-empty AFTERSSTV replaces the offset given to the
		/// separate audio input.
		/// </summary>
		public void EncSub(string InPATHV, string CommandV, string OutPATHV, bool FFMODE, string SSTV_In, string SSTV_Out, string AFTERSSTV)
		{
			CMDLNSTR = CommandV;
			string desV = MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[10].Text;
			string cmdlnV = "";
			string StreamMap;
			if (FFMODE)
			{
				PipeMode = false;
				string SubStr = "";
				bool SubEx = false;
				// Subtitle muxing is considered only for the six MP4-family container tags; RM and
				// SWF outputs never set SubEx.
				if (Strings.InStr(Conversions.ToString(MyProject.Forms.EncSetFrm.OutFComboBox.SelectedItem), "[3GP]", CompareMethod.Text) != 0 || Strings.InStr(Conversions.ToString(MyProject.Forms.EncSetFrm.OutFComboBox.SelectedItem), "[3G2]", CompareMethod.Text) != 0 || Strings.InStr(Conversions.ToString(MyProject.Forms.EncSetFrm.OutFComboBox.SelectedItem), "[K3G]", CompareMethod.Text) != 0 || Strings.InStr(Conversions.ToString(MyProject.Forms.EncSetFrm.OutFComboBox.SelectedItem), "[SKM]", CompareMethod.Text) != 0 || Strings.InStr(Conversions.ToString(MyProject.Forms.EncSetFrm.OutFComboBox.SelectedItem), "[MP4]", CompareMethod.Text) != 0 || Strings.InStr(Conversions.ToString(MyProject.Forms.EncSetFrm.OutFComboBox.SelectedItem), "[MOV]", CompareMethod.Text) != 0)
				{
					// The case-sensitive check skips rows whose sub-item 2 is exactly "X". With
					// sub-item 13 "7", SubStr becomes <app dir>\temp\FF_Subtitle(7).ass.
					if (MyProject.Forms.EncSetFrm.CCMP4CheckBox.Checked && Operators.CompareString(MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[2].Text, "X", false) != 0)
					{
						SubEx = true;
						SubStr = FunctionCls.AppInfoDirectoryPath + "\\temp\\FF_Subtitle(" + MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[13].Text + ").ass";
					}
				}
				string m2PASSTR = "";
				if (MyProject.Forms.MainFrm.strict2CheckBoxV)
				{
					m2PASSTR = " -strict -2";
				}
				string MTThrOptA = "";
				int MTCapV = 1;
				// Only the part of sub-item 8 before the first "|" is checked for "Video: h264".
				// For "Video: mpeg4 | Video: h264" the generic MTComboBoxV2 setting applies. Each
				// setting maps Auto to -1, Frame to 1 and Slice to 2, and any other text leaves
				// the default 1.
				if (Strings.InStr(Strings.Split(MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[8].Text, "|")[0], "Video: h264", CompareMethod.Text) != 0)
				{
					// Sub-item 18 equal to "O" selects the MTAVCDETComboBoxV2 setting instead of
					// MTAVCComboBoxV2.
					if (Operators.CompareString(MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[18].Text, "O", false) == 0)
					{
						string Item_Conv = MyProject.Forms.MainFrm.MTAVCDETComboBoxV2;
						if (Operators.CompareString(Item_Conv, "Auto", false) == 0)
						{
							MTCapV = -1;
						}
						else if (Operators.CompareString(Item_Conv, "Frame", false) == 0)
						{
							MTCapV = 1;
						}
						else if (Operators.CompareString(Item_Conv, "Slice", false) == 0)
						{
							MTCapV = 2;
						}
					}
					else
					{
						string Item_Conv2 = MyProject.Forms.MainFrm.MTAVCComboBoxV2;
						if (Operators.CompareString(Item_Conv2, "Auto", false) == 0)
						{
							MTCapV = -1;
						}
						else if (Operators.CompareString(Item_Conv2, "Frame", false) == 0)
						{
							MTCapV = 1;
						}
						else if (Operators.CompareString(Item_Conv2, "Slice", false) == 0)
						{
							MTCapV = 2;
						}
					}
				}
				else
				{
					string Item_Conv3 = MyProject.Forms.MainFrm.MTComboBoxV2;
					if (Operators.CompareString(Item_Conv3, "Auto", false) == 0)
					{
						MTCapV = -1;
					}
					else if (Operators.CompareString(Item_Conv3, "Frame", false) == 0)
					{
						MTCapV = 1;
					}
					else if (Operators.CompareString(Item_Conv3, "Slice", false) == 0)
					{
						MTCapV = 2;
					}
				}
				// "-1" stays when the vsync choice is empty or unrecognised, when VFR is chosen
				// for RM or SWF, and when AUTO is chosen with the framerate box checked and no
				// double-framerate deinterlace.
				string VSYNCSTR = "-1";
				if (Operators.CompareString(MyProject.Forms.EncSetFrm.VSYNCComboBox.Text, "VFR", false) == 0)
				{
					if (Strings.InStr(Conversions.ToString(MyProject.Forms.EncSetFrm.OutFComboBox.SelectedItem), "[RM]", CompareMethod.Text) == 0 && Strings.InStr(Conversions.ToString(MyProject.Forms.EncSetFrm.OutFComboBox.SelectedItem), "[SWF]", CompareMethod.Text) == 0)
					{
						VSYNCSTR = "vfr";
					}
				}
				else if (Operators.CompareString(MyProject.Forms.EncSetFrm.VSYNCComboBox.Text, "CFR", false) == 0)
				{
					VSYNCSTR = "cfr";
				}
				else if (Operators.CompareString(MyProject.Forms.EncSetFrm.VSYNCComboBox.Text, "AUTO", false) == 0)
				{
					// AUTO forces cfr in two cases: either deinterlace mode doubles the framerate,
					// or the framerate box is unchecked.
					if (MyProject.Forms.EncSetFrm.DeinterlaceCheckBox.Checked && (Operators.CompareString(MyProject.Forms.EncSetFrm.DeinterlaceModeComboBox.Text, "1 - output 1 frame for each field (double framerate)", false) == 0 || Operators.CompareString(MyProject.Forms.EncSetFrm.DeinterlaceModeComboBox.Text, "3 - like 1 but skips spatial interlacing check (double framerate)", false) == 0))
					{
						VSYNCSTR = "cfr";
					}
					else if (!MyProject.Forms.EncSetFrm.FramerateCheckBox.Checked)
					{
						VSYNCSTR = "cfr";
					}
				}
				// DecThreadNumericUpDown is a decimal, so 0 becomes "-threads 0". SSTV_In comes
				// last so a seek lands among the options for the following input. For example: "
				// -threads 0 -thread_type -1 -vsync -1".
				MTThrOptA = " -threads " + Conversions.ToString(MyProject.Forms.MainFrm.DecThreadNumericUpDown) + " -thread_type " + Conversions.ToString(MTCapV) + " -vsync " + VSYNCSTR + SSTV_In;
				MTCAP = Conversions.ToString(MTCapV);
				string TimeSS = "";
				// FileSystem.Dir returns "" when no file matches, so -t is added only if the
				// subtitle file really exists. It is also skipped when an output seek (SSTV_Out)
				// is already given.
				if (SubEx && Operators.CompareString(FileSystem.Dir(SubStr, FileAttribute.Normal), "", false) != 0 && Operators.CompareString(SSTV_Out, "", false) == 0)
				{
					TimeSS = " -t " + MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[1].Text;
				}
				string timeOPT = "";
				// Any text other than "0", even empty, adds an offset. Sub-item 21 and the number
				// left in SSTV_In are added through Val, which yields 0 for non-numeric text. Both
				// empty gives " -ss 0"; "2" with " -ss 3" gives " -ss 5".
				if (Operators.CompareString(MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[21].Text, "0", false) != 0)
				{
					try
					{
						string Item_Conv3 = Strings.Trim(Strings.Replace(SSTV_In, "-ss", "", 1, -1, CompareMethod.Binary));
						timeOPT = " -ss " + Conversions.ToString(Conversion.Val(MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[21].Text) + Conversion.Val(Item_Conv3));
					}
					catch (Exception ex)
					{
						// On failure timeOPT simply stays empty.
						ProjectData.SetProjectError(ex);
						ProjectData.ClearProjectError();
					}
				}
				if (Operators.CompareString(MyProject.Forms.EncSetFrm.AudioCodecComboBox.Text, "Nero AAC", false) == 0)
				{
					// The stream index is taken after the first "#" of sub-item 8 and trimmed at
					// "(" or "[". "Video: mpeg4|#0:1(eng): Audio: aac" yields "0:1(eng)" after the
					// ":" split, then "0:1". Without a "#" the indexing throws and "0:0" stays;
					// with no ":" after the "#", the raw text after it stays.
					StreamMap = "0:0";
					try
					{
						StreamMap = Strings.Split(MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[8].Text, "#", -1, CompareMethod.Binary)[1];
						StreamMap = Strings.Split(StreamMap, ":", -1, CompareMethod.Binary)[0] + ":" + Strings.Split(StreamMap, ":", -1, CompareMethod.Binary)[1];
						if (Strings.InStr(StreamMap, "(", CompareMethod.Text) != 0)
						{
							StreamMap = Strings.Split(StreamMap, "(", -1, CompareMethod.Binary)[0];
						}
						if (Strings.InStr(StreamMap, "[", CompareMethod.Text) != 0)
						{
							StreamMap = Strings.Split(StreamMap, "[", -1, CompareMethod.Binary)[0];
						}
						if (Strings.InStr(StreamMap, "(", CompareMethod.Text) != 0)
						{
							StreamMap = Strings.Split(StreamMap, "(", -1, CompareMethod.Binary)[0];
						}
					}
					catch (Exception ex3)
					{
						ProjectData.SetProjectError(ex3);
						ProjectData.ClearProjectError();
					}
					string WAVFDEC = "";
					// Unless the video is stream-copied, the separate audio input is read with a
					// -0.001 s offset; an AFTERSSTV such as " -ss 5" becomes " -ss -5" instead.
					if (Operators.CompareString(MyProject.Forms.EncSetFrm.VideoCodecComboBox.Text, "Direct Stream Copy", false) != 0)
					{
						WAVFDEC = " -ss -0.001";
					}
					if (Operators.CompareString(AFTERSSTV, "", false) != 0)
					{
						WAVFDEC = " -ss -" + Strings.Replace(AFTERSSTV, " -ss ", "", 1, -1, CompareMethod.Text);
					}
					// On the first pass of a 2-pass CBR job the plain command is used, without the
					// audio file or subtitle inputs.
					if (MyProject.Forms.EncSetFrm.VideoModeComboBox.SelectedIndex == MyProject.Forms.EncSetFrm.VideoModeComboBox.FindString("[2PASS-CBR]") && Operators.CompareString(MyProject.Forms.MainFrm.EncListListView.Items[EncindexI].SubItems[8].Text, "None", false) != 0 && Operators.CompareString(EncPassStr, ", 1/2 Pass", false) == 0)
					{
						cmdlnV = FunctionCls.AppInfoDirectoryPath + "\\ffmpeg\\" + MyProject.Forms.MainFrm.ffmpegbin + m2PASSTR + MTThrOptA + " -y -i \"" + InPATHV + "\" " + CommandV + SSTV_Out + " \"" + OutPATHV + "\"";
					}
					else if (SubEx && Operators.CompareString(FileSystem.Dir(SubStr, FileAttribute.Normal), "", false) != 0)
					{
						// Three inputs: the source (mapped by StreamMap), the audio written beside
						// the output with "A" appended (copied), and the subtitle converted to
						// mov_text. The thread and vsync options are repeated before the subtitle
						// input along with the time offset.
						cmdlnV = FunctionCls.AppInfoDirectoryPath + "\\ffmpeg\\" + MyProject.Forms.MainFrm.ffmpegbin + m2PASSTR + MTThrOptA + " -y -i \"" + InPATHV + "\"" + WAVFDEC + " -i \"" + OutPATHV + "A\"" + MTThrOptA + timeOPT + " -i \"" + SubStr + "\"" + TimeSS + " -map " + StreamMap + " -map 1:0 " + CommandV + SSTV_Out + " -acodec copy -scodec mov_text -map 2:0 \"" + OutPATHV + "\"";
					}
					else
					{
						// Two inputs: the chosen source stream plus the "A" audio file, copied
						// without re-encoding.
						cmdlnV = FunctionCls.AppInfoDirectoryPath + "\\ffmpeg\\" + MyProject.Forms.MainFrm.ffmpegbin + m2PASSTR + MTThrOptA + " -y -i \"" + InPATHV + "\"" + WAVFDEC + " -i \"" + OutPATHV + "A\" -map " + StreamMap + " -map 1:0 " + CommandV + SSTV_Out + " -acodec copy \"" + OutPATHV + "\"";
					}
				}
				else
				{
					// Without Nero AAC the subtitle is added as input 1 on every pass except a 1/2
					// pass.
					if (SubEx && Operators.CompareString(FileSystem.Dir(SubStr, FileAttribute.Normal), "", false) != 0 && Operators.CompareString(EncPassStr, ", 1/2 Pass", false) != 0)
					{
						cmdlnV = FunctionCls.AppInfoDirectoryPath + "\\ffmpeg\\" + MyProject.Forms.MainFrm.ffmpegbin + m2PASSTR + MTThrOptA + " -y -i \"" + InPATHV + "\"" + MTThrOptA + timeOPT + " -i \"" + SubStr + "\"" + TimeSS + " " + CommandV + SSTV_Out + " -scodec mov_text -map 1:0 \"" + OutPATHV + "\"";
					}
					else
					{
						cmdlnV = FunctionCls.AppInfoDirectoryPath + "\\ffmpeg\\" + MyProject.Forms.MainFrm.ffmpegbin + m2PASSTR + MTThrOptA + " -y -i \"" + InPATHV + "\" " + CommandV + SSTV_Out + " \"" + OutPATHV + "\"";
					}
				}
			}
			else
			{
				// Pipe mode runs the input path itself as the program, with no ffmpeg arguments.
				PipeMode = true;
				cmdlnV = "\"" + InPATHV + "\"";
			}

			SafeFileHandle ErPipe = null;
			SafeFileHandle InPipe2 = null;
			// SI carries the standard handles the child will use; cb must hold the marshalled size
			// of the structure.
			WinAPI.STARTUPINFO SI = new WinAPI.STARTUPINFO();
			SI.cb = Marshal.SizeOf(SI);
			SI.dwFlags = 257;
			WinAPI.SECURITY_ATTRIBUTES secAttrs = new WinAPI.SECURITY_ATTRIBUTES();
            secAttrs.nLength = Marshal.SizeOf(secAttrs);
            // Inheritable so that CreateProcess, called with bInheritHandles true, hands the child
            // its pipe ends.
            secAttrs.bInheritHandle = true;
            // The parent reads ErPipe; the child writes its stdout into the other end.
            WinAPI.CreatePipe(out ErPipe, out SI.hStdOutput, secAttrs, 0);
            // The child's stdin reads from this pipe; the parent's write end is InPipe2.
            WinAPI.CreatePipe(out SI.hStdInput, out InPipe2, secAttrs, 0);
            // stderr is a duplicate of the stdout write end, so both streams interleave in one
            // pipe in the order written. The pipe-mode test expects "piped\nerror\n".
            WinAPI.DuplicateHandle(new HandleRef(this, Process.GetCurrentProcess().Handle), SI.hStdOutput, new HandleRef(this, Process.GetCurrentProcess().Handle), out SI.hStdError, 0, bInheritHandle: true, 2);
            // Non-inheritable copies of the parent's ends go into the fields and the inheritable
            // originals are closed just below, so the child never holds the parent's side of
            // either pipe.
            WinAPI.DuplicateHandle(new HandleRef(this, Process.GetCurrentProcess().Handle), InPipe2, new HandleRef(this, Process.GetCurrentProcess().Handle), out InputHandle_EI, 0, bInheritHandle: false, 2);
            WinAPI.DuplicateHandle(new HandleRef(this, Process.GetCurrentProcess().Handle), ErPipe, new HandleRef(this, Process.GetCurrentProcess().Handle), out OutputHandle_EI, 0, bInheritHandle: false, 2);
            ErPipe.Close();
            InPipe2.Close();
            ErPipe.Dispose();
            InPipe2.Dispose();
            int ProcessPriority;
            // ProcessPriorityClass values equal the Windows priority-class flags, so the cast is
            // passed straight as the creation flags. Any index outside 0 to 5, including -1, falls
            // back to Normal.
            if (PriorityComboBox.SelectedIndex == 0)
            {
                ProcessPriority = (int)ProcessPriorityClass.Idle;
            }
            else if (PriorityComboBox.SelectedIndex == 1)
            {
                ProcessPriority = (int)ProcessPriorityClass.BelowNormal;
            }
            else if (PriorityComboBox.SelectedIndex == 2)
            {
                ProcessPriority = (int)ProcessPriorityClass.Normal;
            }
            else if (PriorityComboBox.SelectedIndex == 3)
            {
                ProcessPriority = (int)ProcessPriorityClass.AboveNormal;
            }
            else if (PriorityComboBox.SelectedIndex == 4)
            {
                ProcessPriority = (int)ProcessPriorityClass.High;
            }
            else if (PriorityComboBox.SelectedIndex == 5)
            {
                ProcessPriority = (int)ProcessPriorityClass.RealTime;
            }
            else
            {
                ProcessPriority = (int)ProcessPriorityClass.Normal;
            }
            WinAPI.PROCESS_INFORMATION PI = new WinAPI.PROCESS_INFORMATION();
            // With no application name, the program is the first token of cmdlnV, which is why
            // paths inside it are quoted. Success is judged from PI below.
            WinAPI.CreateProcess(null, cmdlnV, secAttrs, secAttrs, true, ProcessPriority, IntPtr.Zero, null, SI, ref PI);
            // The parent's copies of the child-side ends are closed here, so only the child keeps
            // the pipe write end open.
            SI.hStdInput.Close();
            SI.hStdOutput.Close();
            SI.hStdError.Close();
            // Both a process id and a process handle must be filled in for the launch to count as
            // started.
            if (PI.dwProcessId != 0 && PI.hProcess != IntPtr.Zero)
            {
	            ProcessHandle_EI = PI.hProcess;
	            ThreadHandle_EI = PI.hThread;
	            ProcessID_EI = PI.dwProcessId;
	            // HWNDV is reset per job and looked up on each pass until a window is found.
	            HWNDV = 0L;
	            IntPtr[] ProcessArray = new IntPtr[1] { ProcessHandle_EI };
	            PositionDurationLabel.Text = "Please wait...";
	            do
	            {
		            try
		            {
			            if (HWNDV == 0L)
			            {
				            // GetHwndFromPid returns 0 while the child has no main window, so the
				            // lookup repeats.
				            HWNDV = GetHwndFromPid(checked((int)ProcessID_EI));
			            }
			            GInfo();
			            // EncSub runs on the UI thread, so DoEvents keeps the form painting and
			            // responding during the job; the 10 ms sleep limits the polling rate.
			            Application.DoEvents();
			            Thread.Sleep(10);
		            }
		            catch (Exception ex2)
		            {
			            ProjectData.SetProjectError(ex2);
			            try
			            {
				            if (PipeMode)
				            {
					            WinAPI.PostMessageW((IntPtr)HWNDV, 16, IntPtr.Zero, IntPtr.Zero);
				            }
				            else
				            {
					            WinAPI.TerminateProcess(ProcessHandle_EI, 0);
				            }
			            }
			            catch (Exception ex6)
			            {
				            ProjectData.SetProjectError(ex6);
				            ProjectData.ClearProjectError();
			            }
			            InfoTextBox.Text = ex2.Message;
			            ProjectData.ClearProjectError();
		            }
	            }
	            while (WinAPI.WaitForMultipleObjects(1, ProcessArray, false, 0) != 0);
	            // One more read picks up output written just before the exit, before CHandle
	            // closes the pipe.
	            GInfo();
	            CHandle();
	            TimeElapsedTimer.Enabled = false;
            }
            else
            {
	            // The parameterless Win32Exception takes the last Win32 error, recorded by
	            // CreateProcess because it is declared with SetLastError.
	            InfoTextBox.Text = new Win32Exception().Message;
	            InputHandle_EI.Close();
	            OutputHandle_EI.Close();
            }
		}

		/// <summary>
		/// Reads everything currently waiting in the output pipe without blocking on an empty pipe.
		/// A peek with a zero-size buffer only reports the byte count; if that is above zero,
		/// ReadFile takes up to that many bytes. Only the bytes actually read are decoded with
		/// Encoding.Default and appended to the output box.
		/// </summary>
		private void GInfo()
		{
			byte[] buf = new byte[1];
			uint PipeSize = 0u;
			uint numberOfBytesRead = 0u;
			checked
			{
				if (!Information.IsNothing(OutputHandle_EI))
				{
					byte[] peekBuf = null;
					uint bytesRead = 0u;
					uint BytesLeft = 0u;
					bool ok = WinAPI.PeekNamedPipe(OutputHandle_EI, ref peekBuf, 0u, out bytesRead, out PipeSize, out BytesLeft);
					if (ok && PipeSize > 0)
					{
						// Inside checked, PipeSize + 1 throws OverflowException rather than
						// wrapping; the polling loop in EncSub catches it.
						buf = new byte[PipeSize + 1];
						if (WinAPI.ReadFile(OutputHandle_EI, buf, (uint)buf.Length, out numberOfBytesRead, 0u))
						{
							WriteToOutputBox(Encoding.Default.GetString(buf, 0, (int)Math.Min(numberOfBytesRead, (uint)buf.Length)));
						}
					}
				}
			}
		}

		/// <summary>
		/// Closes the raw process and thread handles when non-zero, and the parent pipe ends when
		/// still open. The fields are not reset afterwards.
		/// </summary>
		private void CHandle()
		{
			if (!ThreadHandle_EI.Equals(IntPtr.Zero))
			{
				WinAPI.CloseHandle(ThreadHandle_EI);
			}
			if (!ProcessHandle_EI.Equals(IntPtr.Zero))
			{
				WinAPI.CloseHandle(ProcessHandle_EI);
			}
			if (InputHandle_EI != null && !InputHandle_EI.IsClosed)
			{
				InputHandle_EI.Close();
			}
			if (OutputHandle_EI != null && !OutputHandle_EI.IsClosed)
			{
				OutputHandle_EI.Close();
			}
		}
	}
}
