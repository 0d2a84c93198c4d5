/*
 * Holds the encode settings as public combo boxes and check boxes, which EncSub reads directly by
 * text, selected item or checked state. Choices builds every combo box, so each one offers a fixed
 * list.
 */
using System.Windows.Forms;

namespace Dorrivik
{
	public class EncSetFrm : Form
	{
		public ComboBox OutFComboBox = Choices("[3GP]", "[3G2]", "[K3G]", "[SKM]", "[MP4]", "[MOV]", "[RM]", "[SWF]");

		public ComboBox VSYNCComboBox = Choices("AUTO", "VFR", "CFR");

		public ComboBox DeinterlaceModeComboBox = Choices("1 - output 1 frame for each field (double framerate)", "3 - like 1 but skips spatial interlacing check (double framerate)");

		public ComboBox AudioCodecComboBox = Choices("Nero AAC");

		public ComboBox VideoCodecComboBox = Choices("Direct Stream Copy");

		public ComboBox VideoModeComboBox = Choices("[2PASS-CBR]");

		public CheckBox CCMP4CheckBox = new CheckBox();

		public CheckBox DeinterlaceCheckBox = new CheckBox();

		public CheckBox FramerateCheckBox = new CheckBox();

		/// <summary>
		/// DropDownList stops free typing, so Text is either one listed item or empty when nothing
		/// is selected. EncSub relies on this when it compares Text against exact item strings.
		/// </summary>
		private static ComboBox Choices(params object[] Items)
		{
			ComboBox Box = new ComboBox();
			Box.DropDownStyle = ComboBoxStyle.DropDownList;
			Box.Items.AddRange(Items);
			return Box;
		}
	}
}
