/*
 * Resolves the folder of the running assembly, under which the ffmpeg and temp paths are built.
 */
using System.IO;

namespace Dorrivik
{
	public class FunctionCls
	{
		public static string AppInfoDirectoryPath => Path.GetDirectoryName(typeof(FunctionCls).Assembly.Location);
	}
}
