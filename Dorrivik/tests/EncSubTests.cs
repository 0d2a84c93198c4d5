/*
 * Exercises EncSub end to end. Each test starts from fresh forms and one queued row "in.avi" with
 * 21 empty sub-items. The ffmpeg binary name is swapped for args.sh, so most tests check the text
 * that program writes back through the output pipe, not a real encode. Shell scripts written by
 * Script stand in for the child in pipe mode.
 */
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using Dorrivik;
using Dorrivik.My;
using Xunit;

public class EncSubTests
{
	private readonly string Dir = FunctionCls.AppInfoDirectoryPath;

	private readonly ListViewItem Item;

	public EncSubTests()
	{
		// Stops a Windows Forms synchronization context from being installed when the test creates
		// controls.
		WindowsFormsSynchronizationContext.AutoInstall = false;
		// Disposing makes MyProject build new instances on next access, so no settings or list
		// rows leak between tests.
		MyProject.Forms.MainFrm.Dispose();
		MyProject.Forms.EncSetFrm.Dispose();
		MyProject.Forms.EncodingFrm.Dispose();
		Item = MyProject.Forms.MainFrm.EncListListView.Items.Add("in.avi");
		for (int i = 1; i <= 21; i++)
		{
			Item.SubItems.Add("");
		}
		MyProject.Forms.MainFrm.ffmpegbin = "args.sh";
	}

	/// <summary>
	/// Runs an ffmpeg-mode job with fixed paths and options, and returns everything the child
	/// wrote.
	/// </summary>
	private string Arguments()
	{
		MyProject.Forms.EncodingFrm.EncSub("in.avi", "-c:v mpeg4", "out.mp4", true, "", "", "");
		return MyProject.Forms.EncodingFrm.OutputTextBox.Text;
	}

	private string Script(string Lines)
	{
		string Path = System.IO.Path.Combine(Dir, "script.sh");
		File.WriteAllText(Path, "#!/bin/sh\n" + Lines + "\n");
		// The script is made executable so pipe mode can run it directly as the program.
		Process.Start("chmod", "+x " + Path).WaitForExit();
		return Path;
	}

	[Fact]
	public void FfmpegJobEncodesTheQueuedFile()
	{
		string Input = Path.Combine(Dir, "in.avi");
		string Output = Path.Combine(Dir, "out.mp4");
		File.Delete(Output);
		Process.Start("ffmpeg", "-nostdin -v error -f lavfi -i testsrc=d=1:s=64x48 -y " + Input).WaitForExit();
		// A fresh MainFrm restores the real ffmpeg binary name and makes the row added by Start
		// the only one, at index 0.
		MyProject.Forms.MainFrm.Dispose();
		string Text = Program.Start(new[] { Input, Output, "-c:v", "mpeg4" }).OutputTextBox.Text;
		Assert.True(File.Exists(Output));
		Assert.Contains("Input #0, avi, from '" + Input + "'", Text);
		Assert.Contains("Output #0, mp4, to '" + Output + "'", Text);
	}

	[Fact]
	public void PipeModeShowsTheScriptsOutput()
	{
		MyProject.Forms.MainFrm.Dispose();
		// stdout and stderr share one pipe, so both lines appear in the box in write order.
		string Text = Program.Start(new[] { Script("echo piped; echo error >&2") }).OutputTextBox.Text;
		Assert.Equal("piped\nerror\n", Text);
	}

	[Theory]
	[InlineData(0, "19")]
	[InlineData(1, "10")]
	[InlineData(2, "0")]
	[InlineData(3, "-5")]
	[InlineData(4, "-10")]
	[InlineData(5, "-20")]
	public void PriorityChoiceSetsTheNiceValue(int Index, string Nice)
	{
		MyProject.Forms.EncodingFrm.PriorityComboBox.SelectedIndex = Index;
		MyProject.Forms.EncodingFrm.EncSub(Script("nice"), "", "", false, "", "", "");
		Assert.Equal(Nice + "\n", MyProject.Forms.EncodingFrm.OutputTextBox.Text);
	}

	[Theory]
	[InlineData("Video: h264 |", "O", "-thread_type 2 ")]
	[InlineData("Video: h264 |", "", "-thread_type 1 ")]
	[InlineData("Video: mpeg4 | Video: h264", "O", "-thread_type -1 ")]
	public void ThreadTypeFollowsTheDecoderChoice(string Streams, string Detected, string Expected)
	{
		Item.SubItems[8].Text = Streams;
		Item.SubItems[18].Text = Detected;
		MyProject.Forms.MainFrm.MTAVCDETComboBoxV2 = "Slice";
		MyProject.Forms.MainFrm.MTAVCComboBoxV2 = "Frame";
		Assert.Contains(Expected, Arguments());
	}

	[Theory]
	[InlineData("VFR", "[MP4]", false, false, "vfr")]
	[InlineData("VFR", "[RM]", false, false, "-1")]
	[InlineData("CFR", "[MP4]", false, true, "cfr")]
	[InlineData("AUTO", "[MP4]", true, true, "cfr")]
	[InlineData("AUTO", "[MP4]", false, false, "cfr")]
	[InlineData("AUTO", "[MP4]", false, true, "-1")]
	[InlineData("", "[MP4]", false, false, "-1")]
	public void VsyncFollowsTheSettings(string Vsync, string Format, bool Deinterlace, bool Framerate, string Expected)
	{
		EncSetFrm Settings = MyProject.Forms.EncSetFrm;
		Settings.VSYNCComboBox.SelectedItem = Vsync;
		Settings.OutFComboBox.SelectedItem = Format;
		Settings.DeinterlaceCheckBox.Checked = Deinterlace;
		Settings.DeinterlaceModeComboBox.SelectedIndex = 1;
		Settings.FramerateCheckBox.Checked = Framerate;
		Assert.Contains(" -vsync " + Expected + " -y ", Arguments());
	}

	[Theory]
	[InlineData(true, false, ", 1/2 Pass", "-y -i in.avi -c:v mpeg4 out.mp4")]
	[InlineData(true, false, "", "-y -i in.avi -threads 0 -thread_type -1 -vsync -1 -ss 0 -i {0}/temp/FF_Subtitle(7).ass -t 9 -c:v mpeg4 -scodec mov_text -map 1:0 out.mp4")]
	[InlineData(false, true, "", "-y -i in.avi -ss -0.001 -i out.mp4A -map 0:1 -map 1:0 -c:v mpeg4 -acodec copy out.mp4")]
	[InlineData(true, true, "", " -ss -0.001 -i out.mp4A -threads 0 -thread_type -1 -vsync -1 -ss 0 -i {0}/temp/FF_Subtitle(7).ass -t 9 -map 0:1 -map 1:0 -c:v mpeg4 -acodec copy -scodec mov_text -map 2:0 out.mp4")]
	[InlineData(false, true, ", 1/2 Pass", "-y -i in.avi -c:v mpeg4 out.mp4")]
	public void SubtitleAndNeroAacCommandLines(bool Subtitle, bool NeroAac, string Pass, string Expected)
	{
		EncSetFrm Settings = MyProject.Forms.EncSetFrm;
		Directory.CreateDirectory(Path.Combine(Dir, "temp"));
		File.WriteAllText(Path.Combine(Dir, "temp", "FF_Subtitle(7).ass"), "");
		Settings.OutFComboBox.SelectedItem = "[MP4]";
		Settings.CCMP4CheckBox.Checked = Subtitle;
		Settings.AudioCodecComboBox.SelectedIndex = NeroAac ? 0 : -1;
		Settings.VideoModeComboBox.SelectedIndex = 0;
		MyProject.Forms.EncodingFrm.EncPassStr = Pass;
		Item.SubItems[1].Text = "9";
		Item.SubItems[8].Text = "Video: mpeg4|#0:1(eng): Audio: aac";
		Item.SubItems[13].Text = "7";
		Assert.Contains(string.Format(Expected, Dir), Arguments());
	}
}
