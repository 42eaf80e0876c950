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
		string ReadBinaryLine = "";
		while (true) {
			byte C = default;
			FileSystem.FileGet(FileSpec, ref C);
			ReadBinaryLine += Strings.Chr(C).ToString();
			// Only CR followed by LF ends the line; a lone CR or LF stays in the result.
			if (Operators.LikeString(ReadBinaryLine, "*\r\n", CompareMethod.Binary)) {
				ReadBinaryLine = Strings.Mid(ReadBinaryLine, 1, checked(Strings.Len(ReadBinaryLine) - 2));
				break;
			}
			// Checked after appending, so the file's last byte is kept.
			if (FileSystem.EOF(FileSpec)) {
				break;
			}
		}
		return ReadBinaryLine;
	}
}
}
