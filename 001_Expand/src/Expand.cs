/*
 * Reads one CRLF-terminated line from a file opened by Visual Basic file number, fetching one byte
 * at a time until the terminator or end of file.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Expand
{
	[StandardModule]
	internal sealed class Expand
	{
		public static bool ErrorEncountered;

		private static string AppPath;

		private static string HomePath;

		public static bool TarpPro = false;

		public static string ReadBinaryLine(int FileSpec)
		{
			string line = "";
			byte byteRead = 0;
            while (true)
            {
				FileSystem.FileGet(FileSpec, ref byteRead);
				line += Strings.Chr(byteRead).ToString();
				// Matches once the text ends in CR LF; those two characters are then dropped, so
				// "ab\r\n" yields "ab".
				if (StringType.StrLike(line, "*\r\n", CompareMethod.Binary))
                {
					line = Strings.Mid(line, 1, checked(Strings.Len(line) - 2));
					break;
                }
                // A last line without CR LF is returned as read.
                if (FileSystem.EOF(FileSpec))
                {
                    break;
                }
            }
			return line;
		}

	}
}
