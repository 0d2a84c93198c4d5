/*
 * Holds the main-window state EncSub reads: the queue list, whose row sub-items describe each job,
 * and encoder options kept as plain fields.
 */
using System.Windows.Forms;

namespace Dorrivik
{
	public class MainFrm : Form
	{
		public ListView EncListListView = new ListView();

		public bool strict2CheckBoxV;

		public string MTComboBoxV2 = "Auto";

		public string MTAVCComboBoxV2 = "Auto";

		public string MTAVCDETComboBoxV2 = "Auto";

		public decimal DecThreadNumericUpDown;

		public string ffmpegbin = "ffmpeg.exe";
	}
}
