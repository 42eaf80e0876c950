/*
 * Reads one line from a file opened by Visual Basic file number, a byte at a time, stopping at CR
 * LF or end of file.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace Collapse
{
internal sealed class Collapse
{
        public static bool ErrorEncountered;
	private static string AppPath;
	private static string HomePath;
	
	public static bool TarpPro = false;

	public static string ReadBinaryLine(int FileSpec)
	{
		string line = "";
		while (true) {
			byte byteRead = default;
			FileSystem.FileGet(FileSpec, ref byteRead);
			line += Strings.Chr(byteRead).ToString();
			// Once the text ends in CR LF, both are cut off, so "ab\r\n" returns "ab".
			if (Operators.LikeString(line, "*\r\n", CompareMethod.Binary)) {
				line = Strings.Mid(line, 1, checked(Strings.Len(line) - 2));
				break;
			}
			// At end of file, any text read so far is returned without a terminator.
			if (FileSystem.EOF(FileSpec)) {
				break;
			}
		}
		return line;
	}
}
}
