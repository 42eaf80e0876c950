/*
 * Checks that the Expand and Collapse ReadBinaryLine methods give the same lines for one sample
 * file. A shared helper writes the text to a temporary file, opens it in binary mode, calls the
 * given reader until end of file, then closes and deletes the file.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Microsoft.VisualBasic;
using Xunit;

public class ReadBinaryLineTests
{
    // Only CR LF ends a line; a lone CR or LF stays, and the last line needs no ending.
    private static List<string> ReadLines(Func<int, string> readBinaryLine)
    {
        string path = Path.GetTempFileName();
        // The segment "b\rc\n\r\n" gives the single line "b\rc\n", because only the final CR LF
        // pair ends it.
        File.WriteAllText(path, "a\r\nb\rc\n\r\nlast");
        int fileSpec = FileSystem.FreeFile();
        FileSystem.FileOpen(fileSpec, path, OpenMode.Binary);
        var lines = new List<string>();
        while (!FileSystem.EOF(fileSpec))
        {
            lines.Add(readBinaryLine(fileSpec));
        }
        FileSystem.FileClose(fileSpec);
        File.Delete(path);
        return lines;
    }

    [Fact]
    public void ExpandReadsLinesEndedByCrLf()
    {
        Assert.Equal(new[] { "a", "b\rc\n", "last" }, ReadLines(Expand.Expand.ReadBinaryLine));
    }

    [Fact]
    public void CollapseReadsLinesEndedByCrLf()
    {
        Assert.Equal(new[] { "a", "b\rc\n", "last" }, ReadLines(Collapse.Collapse.ReadBinaryLine));
    }
}
