' Stand-in for the Windows Scripting Runtime (COM Scripting.FileSystemObject), which can't be had
' here: only the members ToCSV calls, doing the work through System.IO.

Public Class FileSystemObject
    Private Shared ReadOnly Separators() As Char = {"\"c, "/"c}

    Public Function FileExists(ByVal FileSpec As String) As Boolean
        Return IO.File.Exists(FileSpec)
    End Function

    Public Function FolderExists(ByVal FolderSpec As String) As Boolean
        Return IO.Directory.Exists(FolderSpec)
    End Function

    Public Function GetParentFolderName(ByVal Path As String) As String
        Dim Trimmed As String = Path.TrimEnd(Separators)
        Dim Index As Integer = Trimmed.LastIndexOfAny(Separators)
        If Index < 0 Then Return ""
        If Index = 0 Then Return Trimmed.Substring(0, 1)
        Return Trimmed.Substring(0, Index)
    End Function

    Private Function GetFileName(ByVal Path As String) As String
        Dim Trimmed As String = Path.TrimEnd(Separators)
        Return Trimmed.Substring(Trimmed.LastIndexOfAny(Separators) + 1)
    End Function

    Public Function GetBaseName(ByVal Path As String) As String
        Dim Name As String = GetFileName(Path)
        Dim Dot As Integer = Name.LastIndexOf("."c)
        Return If(Dot < 0, Name, Name.Substring(0, Dot))
    End Function

    Public Function GetExtensionName(ByVal Path As String) As String
        Dim Name As String = GetFileName(Path)
        Dim Dot As Integer = Name.LastIndexOf("."c)
        Return If(Dot < 0, "", Name.Substring(Dot + 1))
    End Function

    Public Function GetFile(ByVal FilePath As String) As File
        ' Scripting's GetFile raises an error for a missing file; here no check is made, and the
        ' failure comes only when Size is read.
        Return New File(New IO.FileInfo(FilePath))
    End Function

    Public Function GetFolder(ByVal FolderPath As String) As Folder
        ' Likewise no existence check, unlike Scripting's GetFolder, which raises a path error.
        Return New Folder(New IO.DirectoryInfo(FolderPath))
    End Function

    Public ReadOnly Property Drives As Drives
        Get
            Dim Result As New Drives
            For Each Info As IO.DriveInfo In IO.DriveInfo.GetDrives()
                Result.Add(New Drive(Info))
            Next
            Return Result
        End Get
    End Property
End Class

Public Class File
    Private ReadOnly Info As IO.FileInfo

    Friend Sub New(ByVal Info As IO.FileInfo)
        Me.Info = Info
    End Sub

    Public ReadOnly Property Size As Long
        Get
            Return Info.Length
        End Get
    End Property
End Class

Public Class Folder
    Private ReadOnly Info As IO.DirectoryInfo

    Friend Sub New(ByVal Info As IO.DirectoryInfo)
        Me.Info = Info
    End Sub

    Public ReadOnly Property Path As String
        Get
            Return Info.FullName
        End Get
    End Property

    Public ReadOnly Property SubFolders As Folders
        Get
            Dim Result As New Folders
            For Each SubFolder As IO.DirectoryInfo In Info.GetDirectories()
                Result.Add(New Folder(SubFolder))
            Next
            Return Result
        End Get
    End Property
End Class

Public Class Folders
    Inherits List(Of Folder)
End Class

Public Class Drives
    Inherits List(Of Drive)
End Class

''' <summary>
''' Values follow System.IO.DriveType, so Removable is 2 and Fixed 3, where Scripting numbers them 1
''' and 2.
''' </summary>
Public Enum DriveTypeConst
    Removable = IO.DriveType.Removable
    Fixed = IO.DriveType.Fixed
    Remote = IO.DriveType.Network
    CDRom = IO.DriveType.CDRom
End Enum

Public Class Drive
    Private ReadOnly Info As IO.DriveInfo

    Friend Sub New(ByVal Info As IO.DriveInfo)
        Me.Info = Info
    End Sub

    ' Drive types that have no DriveTypeConst name (RAM disks, unknown mounts) keep their System.IO value.
    Public ReadOnly Property DriveType As DriveTypeConst
        Get
            Return CType(Info.DriveType, DriveTypeConst)
        End Get
    End Property

    ' The letter of a "C:\" root; roots without a letter (as on Linux) give "".
    Public ReadOnly Property DriveLetter As String
        Get
            Return If(Info.Name.Length > 1 AndAlso Info.Name(1) = ":"c, Info.Name.Substring(0, 1), "")
        End Get
    End Property

    ' System.IO tells no share behind a network drive, so this is always "".
    Public ReadOnly Property ShareName As String
        Get
            Return ""
        End Get
    End Property
End Class
