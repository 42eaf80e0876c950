''' <summary>
''' Runs the converter two ways: as a separate mono process for the unlicensed path, and in process
''' through Module1.ConvertToCSV for real conversions and command errors. NewFolder gives each test
''' a fresh temporary folder holding S85.OUT, and Convert points the working directory and console
''' at it for one call, so relative file names and printed messages can be checked.
''' </summary>
Public Class ProgramTests
    <Fact>
    Public Sub UnlicensedRunPrintsLicensingLinesOnly()
        Dim Folder As String = NewFolder()
        ' The quoted path keeps spaces in the base directory from splitting the arguments; the
        ' working directory is the new folder.
        Dim Start As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ToCSV.exe") & """ -T X.OUT")
        Start.WorkingDirectory = Folder
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        Dim Run As Process = Process.Start(Start)
        Dim Output As String = Run.StandardOutput.ReadToEnd()
        Run.WaitForExit()
        ' Splitting on line feeds and dropping empty entries makes the check ignore the final
        ' newline.
        Assert.Equal({"This function is only avaiable for licensed installations of TARP",
                      "Please contact Heatflow Software Group at licensing@heatflow-software.example for a license file"},
                     Output.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

    <Fact>
    Public Sub ConvertToCSVWritesCsvBesideInput()
        Dim Folder As String = NewFolder()
        Dim Output As String = Convert(Folder, "-T S85.OUT")
        Assert.Contains("Done", Output)
        ' The CSV takes the input's base name with a .csv extension in the same folder; the header
        ' lists the two problem times and each node row its temperatures.
        Assert.Equal({"Node#,0.0,100.0", "SUB.1,20.5,22.5", "SUB.2,21.5,23.5"},
                     IO.File.ReadAllLines(IO.Path.Combine(Folder, "S85.csv")))
    End Sub

    <Fact>
    Public Sub ConvertToCSVRefusesBadCommands()
        Dim Folder As String = NewFolder()
        Assert.Contains("SourceParameter:X not recognized", Convert(Folder, "-X S85.OUT"))
        ' A rejected parameter must leave no CSV behind.
        Assert.False(IO.File.Exists(IO.Path.Combine(Folder, "S85.csv")))
        Assert.Contains("Input File not found", Convert(Folder, "-T NONE.OUT"))
        ' "-T" with no file name is reported as a missing file, not as a missing format.
        Assert.Contains("Input File not found", Convert(Folder, "-T"))
        Assert.Contains("No Input File or Format Specified", Convert(Folder, ""))
        Assert.Contains("Usage: ToCSV.exe -parameter filename", Convert(Folder, "-?"))
    End Sub

    ' A folder holding a small SINDA '85 output, S85.OUT.
    Private Function NewFolder() As String
        ' A random name under the temp path keeps tests from sharing files.
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllLines(IO.Path.Combine(Folder, "S85.OUT"), {
            " SYSTEMS IMPROVED NUMERICAL DIFFERENCING ANALYZER '85 (SINDA '85)",
            " SUBMODEL NAME = SUB",
            " FWDBCK",
            " PROBLEM TIME = 0.0 VS. 200.0",
            " T     1=  20.5    T     2=  21.5",
            " PROBLEM TIME = 100.0 VS. 200.0",
            " T     1=  22.5    T     2=  23.5"})
        Return Folder
    End Function

    ' Runs the command line work in Folder, as ToCSV.exe started there, and returns what it printed.
    Private Function Convert(ByVal Folder As String, ByVal CommandText As String) As String
        ' Both the working directory and Console.Out are restored in Finally, so a failing
        ' conversion still leaves the runner's console and directory as they were.
        Dim SavedFolder As String = Environment.CurrentDirectory
        Dim SavedOut As IO.TextWriter = Console.Out
        Dim Output As New IO.StringWriter
        Environment.CurrentDirectory = Folder
        Console.SetOut(Output)
        Try
            Module1.ConvertToCSV(CommandText)
        Finally
            Console.SetOut(SavedOut)
            Environment.CurrentDirectory = SavedFolder
        End Try
        Return Output.ToString
    End Function
End Class
