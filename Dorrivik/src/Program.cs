/*
 * Entry point that shows the encoding form and runs one job from the command line. It then hands
 * the form to the message loop.
 */
using System;
using System.Windows.Forms;
using Dorrivik.My;

namespace Dorrivik
{
	internal static class Program
	{
		[STAThread]
		private static void Main(string[] args)
		{
			Application.Run(Start(args));
		}

		/// <summary>
		/// The job runs synchronously inside Start, before Application.Run, so the returned form
		/// already shows the finished output.
		/// </summary>
		internal static EncodingFrm Start(string[] args)
		{
			EncodingFrm Frm = MyProject.Forms.EncodingFrm;
			Frm.Show();
			if (args.Length > 0)
			{
				ListViewItem Item = MyProject.Forms.MainFrm.EncListListView.Items.Add(args[0]);
				// Fills sub-items 1 to 21 so every index EncSub reads exists. The output path also
				// goes into sub-item 10.
				for (int i = 1; i <= 21; i++)
				{
					Item.SubItems.Add((i == 10 && args.Length > 1) ? args[1] : "");
				}
				if (args.Length == 1)
				{
					Frm.EncSub(args[0], "", "", false, "", "", "");
				}
				else
				{
					// Arguments are input, output, then the encoder options; for example {in, out,
					// "-c:v", "mpeg4"} gives the command text "-c:v mpeg4". A single argument runs
					// it in pipe mode instead.
					Frm.EncSub(args[0], string.Join(" ", args, 2, args.Length - 2), args[1], true, "", "", "");
				}
			}
			return Frm;
		}
	}
}
