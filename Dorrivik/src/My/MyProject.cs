/*
 * Gives each form one shared, lazily created instance. A new one is made whenever the stored
 * instance is null or disposed, so disposing a form resets all its state on the next access.
 */
using System.Windows.Forms;

namespace Dorrivik.My
{
	internal static class MyProject
	{
		internal static class Forms
		{
			private static MainFrm m_MainFrm;

			private static EncSetFrm m_EncSetFrm;

			private static EncodingFrm m_EncodingFrm;

			public static MainFrm MainFrm => Create__Instance__(ref m_MainFrm);

			public static EncSetFrm EncSetFrm => Create__Instance__(ref m_EncSetFrm);

			public static EncodingFrm EncodingFrm => Create__Instance__(ref m_EncodingFrm);

			private static T Create__Instance__<T>(ref T Instance) where T : Form, new()
			{
				if (Instance == null || Instance.IsDisposed)
				{
					Instance = new T();
				}
				return Instance;
			}
		}
	}
}
