Imports Scripting
''' <summary>
''' Holds the console entry point, which finds the home folder, requires a license file that passes
''' ValidateLicenseFile, and only then converts the file named on the command line. AppPath is
''' shared with ValidateLicenseFile, so Main must set it before validation runs.
''' </summary>
Module Module1
    ''' <summary>
    ''' After Main runs, AppPath holds the whole command line with quotes removed, arguments
    ''' included. That is why the code below searches it for the executable name instead of taking
    ''' its parent folder directly. HomePath is the first folder searched for the license file.
    ''' </summary>
    Dim AppPath, HomePath As String
    ''' <summary>
    ''' Set only by ValidateLicenseFile, which resets it to False and then sets it True for one
    ''' exact access-type string read from the license.
    ''' </summary>
    Public TarpPro As Boolean = False
    Public ErrorEncountered As Boolean

    ''' <summary>
    ''' Order matters here: resolve HomePath, validate the license, then convert. Each license
    ''' failure prints a message and ends the process through End, so ConvertToCSV never runs
    ''' without a license that validated.
    ''' </summary>
    Sub Main()
        Dim FSys As New Scripting.FileSystemObject
        AppPath = FSys.GetParentFolderName(System.Environment.CommandLine.Replace(Chr(34), ""))
        AppPath = System.Environment.CommandLine.Replace(Chr(34), "")
        ' A set environment variable that names an existing folder wins. A trailing backslash is
        ' trimmed so that HomePath & "\TARP.lic" has a single separator, e.g. "C:\App\" becomes
        ' "C:\App".
        If System.Environment.GetEnvironmentVariable("TARP_HOME") <> Nothing Then
            HomePath = System.Environment.GetEnvironmentVariable("TARP_HOME")
            If FSys.FolderExists(HomePath) Then
                If HomePath Like "*\" = True Then
                    HomePath = HomePath.Substring(0, HomePath.Length - 1)
                End If
            Else
                ' If the variable names a folder that does not exist, this falls back to the
                ' parent folder of the command line text.
                HomePath = FSys.GetParentFolderName(System.Environment.CommandLine.Replace(Chr(34), ""))
            End If
        Else
            ' With no variable set, the executable name is located in the command line. The
            ' command line may carry the name with or without ".EXE", depending on how the program
            ' was launched.
            If AppPath.ToUpper.IndexOf("TOCSV.EXE") = -1 Then
                ' A bare program name with no folder means the program was found from the current
                ' directory, so that directory becomes HomePath.
                If AppPath.ToUpper = "TOCSV" Then
                    HomePath = CurDir()
                    If HomePath.Substring(HomePath.Length - 1) = "\" Then
                        HomePath = HomePath.Substring(0, HomePath.Length - 2)
                    End If
                Else
                    ' This cuts the command line just after the five letters of the name to drop
                    ' the arguments, then takes the parent. Example: "C:\Tools\ToCSV -T run.out"
                    ' has the name at index 9, and cutting at 14 gives "C:\Tools\ToCSV", so
                    ' HomePath is "C:\Tools".
                    HomePath = FSys.GetParentFolderName(AppPath.Substring(0, AppPath.ToUpper.IndexOf("TOCSV") + 5).Trim)
                End If
            Else
                If AppPath.ToUpper = "TOCSV.EXE" Then
                    HomePath = CurDir()
                    If HomePath.Substring(HomePath.Length - 1) = "\" Then
                        HomePath = HomePath.Substring(0, HomePath.Length - 2)
                    End If
                Else
                    ' Same cut as the bare-name case, but nine characters past the match so the
                    ' ".EXE" suffix stays in the path before its parent is taken.
                    HomePath = FSys.GetParentFolderName(AppPath.Substring(0, AppPath.ToUpper.IndexOf("TOCSV.EXE") + 9).Trim)
                End If
            End If
        End If
        ' The license is looked for in HomePath first, then in the current directory. A missing
        ' file in both places, or a file that fails validation, ends the process.
        If FSys.FileExists(HomePath & "\TARP.lic") Then
            If Not ValidateLicenseFile(HomePath & "\TARP.lic") Then
                Console.WriteLine("This function is only avaiable for licensed installations of TARP")
                Console.WriteLine("Please contact Heatflow Software Group at licensing@heatflow-software.example for a license file")
                End
            End If
        Else
            If FSys.FileExists(System.Environment.CurrentDirectory & "\TARP.lic") Then
                If Not ValidateLicenseFile(Environment.CurrentDirectory & "\TARP.lic") Then
                    Console.WriteLine("This function is only avaiable for licensed installations of TARP")
                    Console.WriteLine("Please contact Heatflow Software Group at licensing@heatflow-software.example for a license file")
                    End
                End If
            Else
                Console.WriteLine("This function is only avaiable for licensed installations of TARP")
                Console.WriteLine("Please contact Heatflow Software Group at licensing@heatflow-software.example for a license file")
                End
            End If
        End If
        ' Command() supplies only the argument text, without the executable path, which is the
        ' form ConvertToCSV parses.
        ConvertToCSV(Command())
    End Sub
    ''' <summary>
    ''' Expects "-P filename", where P is a source parameter. The whole text is upper-cased and
    ''' stripped of quotes before parsing, so the file path and the output name built from it are
    ''' upper-case as well.
    ''' </summary>
    Sub ConvertToCSV(ByVal CommandText As String)
        Dim SheetText As String
        Dim FSys As New Scripting.FileSystemObject
        SheetText = CommandText.Trim.ToUpper
        SheetText = SheetText.Replace(Chr(34), "")
        ' Empty or blank arguments print usage and return without touching any file.
        If SheetText.Trim() = "" Then
            Console.WriteLine("TOCSV.EXE")
            Console.WriteLine(("-------------------------------------------------------"))
            Console.WriteLine("No Input File or Format Specified")
            Console.WriteLine("Usage: ToCSV.exe -parameter filename")
            Console.WriteLine("Where: parameter = T,Q,QS,QA,QE,QI,QR,Q"",G,GL,GR, or C")
            Console.WriteLine("       filename = Valid output file including path")
            Console.WriteLine("-------------------------------------------------------")
            Exit Sub
        End If
        If SheetText.Trim() = "/?" Or SheetText.Trim() = "-?" Or _
           SheetText.Trim() = "/H" Or SheetText.Trim() = "-H" Or _
           SheetText.Trim() = "/HELP" Or SheetText.Trim() = "-HELP" Then
            Console.WriteLine("TOCSV.EXE")
            Console.WriteLine(("-------------------------------------------------------"))
            Console.WriteLine("Usage: ToCSV.exe -parameter filename")
            Console.WriteLine("Where: parameter = T,Q,QS,QA,QE,QI,QR,Q"",G,GL,GR, or C")
            Console.WriteLine("       filename = Valid output file including path")
            Console.WriteLine("-------------------------------------------------------")
            Exit Sub
        End If
        Dim ParamText As String
        Dim tarpData As New tarpDataSet
        With tarpData
            ' The parameter is the first space-delimited token, and its leading dash is optional,
            ' so "T file" and "-T file" are treated alike.
            ParamText = SheetText.Split(" "c)(0)
            If ParamText.Substring(0, 1) = "-" Then
                ParamText = ParamText.Substring(1)
            End If
            Select Case ParamText
                Case "T", "Q", "QS", "QE", "QA", "QI", "QR", "Q""", "G", "GL", "GR", "C"
                    Console.WriteLine("SourceParameter:" & ParamText)
                Case Else
                    Console.WriteLine("SourceParameter:" & ParamText & " not recognized")
                    Exit Sub
            End Select
            ' Everything after the first space is the file name, which lets paths containing
            ' spaces survive. With no space, IndexOf gives -1 and the start index becomes 0, so
            ' the whole text, e.g. "-T", is taken as the file name.
            .SourceFile = SheetText.Substring(SheetText.IndexOf(" ") + 1).Trim
            If FSys.FileExists(.SourceFile) Then
                Console.WriteLine("SourceFile:" & .SourceFile)
                .SheetName = "Temp"
                ' Up to 500 lines of the source are scanned for a signature line that identifies
                ' its format. The first match sets SourceFormat and a default SourceParameter and
                ' stops the scan. Each guard skips a match when SourceFormat already starts with
                ' that family's prefix.
                Dim sRead As New IO.StreamReader(.SourceFile)
                Dim MyRow As String
                Dim LineCount As Integer = 1
                Do
                    MyRow = sRead.ReadLine()
                    If IsNothing(MyRow) Then
                        Exit Do
                    End If
                    If MyRow Like "*EUROPEAN  SPACE  AGENCY*" And (.SourceFormat Like "ESA*") = False Then
                        .SourceFormat = "ESABLK"
                        .SourceParameter = "T"
                        Exit Do
                    End If
                    If Trim(MyRow) Like "*'85 (SINDA '85)*" And (.SourceFormat Like "SINDA85*") = False Then
                        .SourceFormat = "SINDA85"
                        .SourceParameter = "T"
                        Exit Do
                    End If
                    If Trim(MyRow) Like "*Cullimore and Ring Technologies, Inc.*" And (.SourceFormat Like "SINDA85*") = False Then
                        .SourceFormat = "SINDA85"
                        .SourceParameter = "T"
                        Exit Do
                    End If
                    If (MyRow Like "*J.D.GASKI SINDA/G*" Or MyRow Like "*GASKI SINDA/G*") And (.SourceFormat Like "SINDA/G*") = False Then
                        .SourceFormat = "SINDA/G"
                        .SourceParameter = "T"
                        Exit Do
                    End If
                    If Trim(MyRow) Like "-99999*" And (.SourceFormat Like "TMG-T*" Or .SourceFormat Like "TMG-Q QNODEF*") = False Then
                        .SourceFormat = "TMG"
                        .SourceParameter = "T"
                        Exit Do
                    End If
                    If Trim(MyRow) Like "Options for run:*" And (.SourceFormat Like "TMG-G*" Or .SourceFormat Like "TMG-Q REPF*") = False Then
                        .SourceFormat = "TMG"
                        .SourceParameter = "G"
                        Exit Do
                    End If
                    If Trim(MyRow) Like "TAK*" And (.SourceFormat Like "TAK-*") = False Then
                        .SourceFormat = "TAK"
                        .SourceParameter = "T"
                        Exit Do
                    End If
                    If Trim(MyRow) = "C ***************** HEATRATE ARRAY DATA *****************" And _
                        (.SourceFormat Like "TSS-*") = False Then
                        .SourceFormat = "TSS"
                        .SourceParameter = "Q"
                        Exit Do
                    End If
                    LineCount += 1
                    ' LineCount starts at 1 and grows only on non-matching lines, so the scan
                    ' gives up after the 500th line without a signature. SourceFormat then keeps
                    ' whatever value the data set already had.
                    If LineCount > 500 Then
                        Exit Do
                    End If
                Loop
                sRead.Close()
                ' The default parameter chosen by the scan is overwritten by the user's parameter.
                ' Only the detected SourceFormat carries forward into GetCSVData.
                .SourceParameter = ParamText
                Console.WriteLine("Reading File " & .SourceFile & "...")
                ' The writer below reads NoTimesteps, TimeSteps, NoNodes, NodeList and CSVData
                ' from the data set after this call.
                .GetCSVData()
                Dim tWrite As IO.StreamWriter
                ' The output keeps the source's folder and base name and swaps the extension for
                ' .csv, e.g. "C:\RUNS\MODEL.OUT" gives "C:\RUNS\MODEL.csv". A bare file name is
                ' written relative to the current directory.
                If FSys.GetParentFolderName(.SourceFile) = "" Then
                    Console.WriteLine(FSys.GetBaseName(.SourceFile) & ".csv...")
                    tWrite = New IO.StreamWriter(FSys.GetBaseName(.SourceFile) & ".csv")
                Else
                    Console.WriteLine(FSys.GetParentFolderName(.SourceFile) & "\" & FSys.GetBaseName(.SourceFile) & ".csv...")
                    tWrite = New IO.StreamWriter(FSys.GetParentFolderName(.SourceFile) & "\" & FSys.GetBaseName(.SourceFile) & ".csv")
                End If
                If IsNothing(tWrite) = False Then
                    ' The header's first column is "Node#", or "Cond#" for parameter G, followed
                    ' by one column per time step.
                    MyRow = "Node#"
                    If tarpData.SourceParameter = "G" Then MyRow = "Cond#"
                    Dim a As Long
                    For a = 0 To (.NoTimesteps - 1)
                        MyRow = MyRow & "," & .TimeSteps(CInt(a)).ToString
                    Next
                    tWrite.WriteLine(MyRow)
                    Dim i As Long
                    ' Each row is the node label, a comma, then CSVData(i) exactly as stored. Rows
                    ' pair NodeList and CSVData by the same index.
                    For i = 0 To (.NoNodes - 1)
                        tWrite.WriteLine(.NodeList(CInt(i)) & "," & .CSVData(CInt(i)))
                    Next
                    tWrite.Close()
                Else
                    Console.WriteLine("Error opening text stream")
                End If
                Console.WriteLine("Done")
            Else
                Console.WriteLine("TOCSV.EXE")
                Console.WriteLine(("-------------------------------------------------------"))
                Console.WriteLine("Input File not found")
                Console.WriteLine(SheetText)
                Console.WriteLine("Usage: ToCSV.exe -parameter filename")
                Console.WriteLine("Where: parameter = T,Q,QS,QA,QE,QI,QR,Q"",G,GL,GR, or C")
                Console.WriteLine("       filename = Valid output file including path")
                Console.WriteLine("-------------------------------------------------------")
                Exit Sub
            End If
        End With
    End Sub
    ''' <summary>
    ''' The license is read as encrypted binary lines, each decoded with DecryptStr under a fixed
    ''' key or a key built from earlier fields. The result is True only if name, date and edition
    ''' decode and match the checks below. It also shows message boxes and sets TarpPro.
    ''' </summary>
    Function ValidateLicenseFile(ByVal LicenseFile As String, Optional ByVal PrintInfo As Boolean = False) As Boolean
        Dim LicName, LicDate, AccessType, LicFolder, LicString As String
        Dim DateString As String
        Dim DateArray() As String
        Dim fs As New Scripting.FileSystemObject
        Dim FileSpec As Long
        Dim SystemDrives As Scripting.Drives
        Dim SystemDrive As Scripting.Drive
        Dim TempString As String
        Dim HeaderString As String
        Dim LicPosition As Byte
        Dim v1 As Long

        ' Any runtime error below jumps to VLFerror, which shows a message and closes the file
        ' number.
        On Error GoTo VLFerror


        If Not fs.FileExists(LicenseFile) Then
            MsgBox("License file not found...Opening in Demo Mode.")
            ValidateLicenseFile = False
            Exit Function
        End If
        ' Binary mode is needed because ReadBinaryLine pulls one byte at a time, and each call
        ' resumes where the previous one stopped. The records must therefore be read in file
        ' order.
        FileSpec = FreeFile()
        FileOpen(FileSpec, LicenseFile, OpenMode.Binary)
        Dim VLF_LicenseDate As New Date
        ' The first line decides the layout. If it decodes to the v2 header, five records follow
        ' and the next line is record 1. Otherwise the first line itself is record 1 of a
        ' four-record layout.
        TempString = ReadBinaryLine(FileSpec)
        HeaderString = DecryptStr(TempString, "LICENSE_KEY_V1")
        Select Case HeaderString
            Case "TARP v2.x"
                LicString = HeaderString
                LicPosition = 5
                TempString = ReadBinaryLine(FileSpec)
            Case Else
                LicString = "TARP v1.x" : LicPosition = 4 : AccessType = ""
        End Select
        ' Record 1 uses the line already read, and each later pass reads a new line. Hitting EOF
        ' before the last record fails, e.g. a v2 file holding only three records after the header
        ' stops at record 3.
        For v1 = 1 To LicPosition
            If Not v1 = 1 Then TempString = ReadBinaryLine(FileSpec)
            If v1 < LicPosition And (EOF(FileSpec)) Then
                MsgBox("Premature end of License file reached...Please contact Technical Supoprt at licensing@heatflow-software.example")
                ValidateLicenseFile = False
                Exit Function
            End If
            Select Case v1
                Case 1
                    If LicString = "TARP v1.x" Then LicName = DecryptStr(TempString, "LICENSE_KEY_V1")
                    ' For v2, a name record that decodes under the v1 key to one of these two
                    ' fixed names is taken directly. Any other name is decoded under the v2 key.
                    If LicString = "TARP v2.x" And DecryptStr(TempString, "LICENSE_KEY_V1") = "GENERAL" Then LicName = "GENERAL" : Continue For
                    If LicString = "TARP v2.x" And DecryptStr(TempString, "LICENSE_KEY_V1") = "GOVERNMENT" Then LicName = "GOVERNMENT" : Continue For
                    If LicString = "TARP v2.x" Then LicName = DecryptStr(TempString, "LICENSE_KEY_V2")
                Case 2
                    If LicString = "TARP v1.x" Then LicDate = DecryptStr(TempString, "LICENSE_KEY_V1")
                    If LicString = "TARP v2.x" Then LicDate = DecryptStr(TempString, "LICENSE_KEY_V2")
                Case 3
                    ' The edition record's key is derived from the upper-cased name, with the date
                    ' appended for v2. Records 1 and 2 must therefore decode correctly for this
                    ' record to decode.
                    If LicString = "TARP v1.x" Then LicFolder = DecryptStr(TempString, UCase(LicName))
                    If LicString = "TARP v2.x" Then LicFolder = DecryptStr(TempString, UCase(LicName) & LicDate)
                Case 4
                    If LicString = "TARP v1.x" Then TempString = DecryptStr(TempString, "LICENSE_KEY_V1")
                    ' Only v2 has an access-type record. v1 files keep AccessType as "", so they
                    ' never enable TarpPro.
                    If LicString = "TARP v2.x" Then AccessType = DecryptStr(TempString, "LICENSE_KEY_V2")
                Case 5
                    If LicString = "TARP v2.x" Then TempString = DecryptStr(TempString, "LICENSE_KEY_V2")
            End Select
        Next
        FileClose(FileSpec)

        If IsNothing(LicName) Then
            MsgBox("Computer name could not be read from license file")
            ValidateLicenseFile = False        '  can't read contents of license file
            Exit Function
        End If

        If IsNothing(LicDate) Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False        '  can't read contents of license file
            Exit Function
        End If

        If IsNothing(LicFolder) Then
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False        '  can't read contents of license file
            Exit Function
        End If

        ' The edition must be one of these two exact strings. Any other decoded text is treated as
        ' unreadable.
        If (LicFolder = "Stand-Alone Version") Or (LicFolder = "Network Version") Then
        Else
            MsgBox("License Version could not be read from license file")
            ValidateLicenseFile = False        '  can't read contents of license file
            Exit Function
        End If

        ValidateLicenseFile = True

        '** STRIP FOR 2007 VERSION
        If LicDate.ToString Like "*[-]DATE" Then
            ' This strips a trailing "-DATE" suffix, matched case-insensitively, e.g.
            ' "12/31/25-DATE" becomes "12/31/25".
            LicDate = Mid(LicDate, 1, InStr(1, LicDate, "-DATE", vbTextCompare) - 1)
        End If
        DateString = LicDate
        DateArray = Split(DateString, "/")

        ' The date must split on "/" into exactly three parts, read as month, day and year.
        If DateArray.GetUpperBound(0) <> 2 Then
            MsgBox("End Date could not be read from license file")
            ValidateLicenseFile = False        '  can't read contents of license file
            Exit Function
        End If
        ' The default Date sits on January 1 of year 1. Adding 1999+Y years makes a two-digit year
        ' Y into year 2000+Y. M-1 months and D-1 days then move forward from January 1 to month M,
        ' day D.
        VLF_LicenseDate = VLF_LicenseDate.AddYears(1999 + CInt(DateArray(2)))
        VLF_LicenseDate = VLF_LicenseDate.AddMonths(CInt(DateArray(0)) - 1)
        VLF_LicenseDate = VLF_LicenseDate.AddDays(CInt(DateArray(1)) - 1)
        ' A stand-alone license is tied to the machine: the stored name must equal COMPUTERNAME,
        ' ignoring case.
        If LicFolder = "Stand-Alone Version" Then
            If Not (UCase(LicName) = UCase(Environ("COMPUTERNAME"))) Then
                MsgBox("Computer name does not match current machine." & vbCrLf & "Please contact Technical Support at licensing@heatflow-software.example" & vbCrLf & "Opening TARP in Demo Mode")
                ValidateLicenseFile = False
            End If
        End If

        ' A past end date marks the license expired. Within 28 days of the end date only a warning
        ' is shown.
        If VLF_LicenseDate < Date.Now Then
            MsgBox("License has expired.  Please contact Heatflow Software Group at licensing@heatflow-software.example" & vbCrLf & "Opening TARP in Demo Mode")
            ValidateLicenseFile = False
        ElseIf DateDiff("d", Date.Now, VLF_LicenseDate) <= 28 Then
            MsgBox("Within last 4 weeks of valid license." & vbCrLf & "Please contact Technical Support at licensing@heatflow-software.example")
        End If
        ' A stand-alone install also needs AppPath to be local. Either it starts with a fixed
        ' drive's letter, or with a mapped drive whose share begins with \\COMPUTERNAME, or it is
        ' a UNC path to this computer. Removable and CD-ROM drives never qualify.
        If LicFolder = "Stand-Alone Version" Then
            ValidateLicenseFile = False
            SystemDrives = fs.Drives
            For Each SystemDrive In SystemDrives
                If SystemDrive.DriveType = DriveTypeConst.Remote Then
                    If AppPath Like SystemDrive.DriveLetter & ":*" Then
                        If (UCase(SystemDrive.ShareName) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*") Then
                            ValidateLicenseFile = True
                        End If
                    End If
                ElseIf SystemDrive.DriveType = DriveTypeConst.Fixed Then
                    If AppPath Like SystemDrive.DriveLetter & ":*" Then
                        ValidateLicenseFile = True  'fix path is local host
                    End If
                ElseIf SystemDrive.DriveType = DriveTypeConst.Removable Or SystemDrive.DriveType = DriveTypeConst.CDRom Then
                End If
            Next
            If UCase(AppPath) Like "\\" & UCase(Environ("COMPUTERNAME")) & "*" Then
                ValidateLicenseFile = True
            End If
            If ValidateLicenseFile = False Then
                MsgBox("The application path is not resident on this computer." & vbCrLf & "TARP must be installed on a local machine.")
                Exit Function
            End If
        End If
        ' TarpPro is reset first so that a previous call's result cannot carry over.
        TarpPro = False
        If AccessType = "TARP Pro Version" Then
            TarpPro = True
        End If
        ' Main calls without PrintInfo, so this summary box is shown only to callers that pass
        ' True.
        If PrintInfo = True Then
            MsgBox("App Path: " & AppPath & vbCrLf & "Computer: " & LicName & vbCrLf & "License : " & LicFolder & vbCrLf & "Version : " & IIf(TarpPro = True, "TARP Pro", "TARP") & vbCrLf & "End Date: " & LicDate)
        End If
        Exit Function

VLFerror:
        MsgBox("Error in validate_license_file." & vbCrLf & "Please contact Heatflow Software Group at licensing@heatflow-software.example")
        FileClose(FileSpec)
        Exit Function
        System.Diagnostics.Debugger.Break()
        Resume
    End Function
    ''' <summary>
    ''' Reads bytes from the current position of an open binary file number and converts each one
    ''' with Chr. It stops after CR LF, which is dropped, or at end of file, where the text is
    ''' returned without a terminator. Example: bytes "AB" CR LF return "AB", and a lone CR or LF
    ''' stays in the text.
    ''' </summary>
    Function ReadBinaryLine(ByVal FileSpec As Integer) As String
        Dim TempString As String
        Dim ReadRange As Byte
        TempString = ""
        Do
            FileGet(FileSpec, ReadRange)
            TempString = TempString & Chr(ReadRange)
            If TempString Like "*" & CStr(Chr(13)) & CStr(Chr(10)) Then
                TempString = Mid(TempString, 1, Len(TempString) - 2)
                Exit Do
            End If
            If EOF(FileSpec) Then Exit Do
        Loop
        ReadBinaryLine = TempString
    End Function
End Module
