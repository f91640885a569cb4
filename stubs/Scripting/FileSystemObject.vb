' Stand-in for the COM Scripting runtime (scrrun.dll), which does not exist under Mono. It holds
' only the members the three programs call, each doing its work through System.IO. Paths may be
' written with "\" or "/"; both count as separators.
Imports System.IO

Namespace Scripting

    Public Enum DriveTypeConst
        UnknownType = 0
        Removable = 1
        Fixed = 2
        Remote = 3
        CDRom = 4
        RamDisk = 5
    End Enum

    Public Class FileSystemObject

        ' The path with each "\" or "/" turned into this system's separator.
        Private Shared Function LocalPath(ByVal PathSpec As String) As String
            Return PathSpec.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
        End Function

        ' The last part of the path, after its last separator.
        Private Shared Function LastPart(ByVal PathSpec As String) As String
            Return PathSpec.Substring(PathSpec.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
        End Function

        Public Function FileExists(ByVal FileSpec As String) As Boolean
            Return IO.File.Exists(LocalPath(FileSpec))
        End Function

        Public Function FolderExists(ByVal FolderSpec As String) As Boolean
            Return Directory.Exists(LocalPath(FolderSpec))
        End Function

        Public Function GetParentFolderName(ByVal PathSpec As String) As String
            Dim Trimmed As String = PathSpec.TrimEnd("\"c, "/"c)
            Dim Cut As Integer = Trimmed.LastIndexOfAny(New Char() {"\"c, "/"c})
            If Cut = -1 Then Return ""
            If Cut = 0 Then Return Trimmed.Substring(0, 1)
            Return Trimmed.Substring(0, Cut)
        End Function

        Public Function GetBaseName(ByVal PathSpec As String) As String
            Dim Name As String = LastPart(PathSpec)
            If Name.LastIndexOf(".") = -1 Then Return Name
            Return Name.Substring(0, Name.LastIndexOf("."))
        End Function

        Public Function GetExtensionName(ByVal PathSpec As String) As String
            Dim Name As String = LastPart(PathSpec)
            If Name.LastIndexOf(".") = -1 Then Return ""
            Return Name.Substring(Name.LastIndexOf(".") + 1)
        End Function

        Public Sub CopyFile(ByVal Source As String, ByVal Destination As String, Optional ByVal OverWriteFiles As Boolean = True)
            ' Unlike the Scripting runtime, whose CopyFile accepts wildcards in Source and treats
            ' a Destination ending in a separator as a folder, this stub passes both paths
            ' straight to File.Copy, so it copies only a single named file to a file path.
            IO.File.Copy(LocalPath(Source), LocalPath(Destination), OverWriteFiles)
        End Sub

        Public Function GetFile(ByVal FilePath As String) As File
            Return New File(New FileInfo(LocalPath(FilePath)).Length)
        End Function

        Public Function GetFolder(ByVal FolderPath As String) As Folder
            ' Unlike the Scripting runtime, which raises an error at once for a folder that does
            ' not exist, this stub builds the Folder without any check. The failure comes only
            ' later, from Directory.GetDirectories, when SubFolders is read.
            Return New Folder(LocalPath(FolderPath))
        End Function

        Public ReadOnly Property Drives() As Drives
            Get
                Drives = New Drives
                For Each Info As DriveInfo In DriveInfo.GetDrives()
                    Drives.Add(New Drive(Info))
                Next
            End Get
        End Property

    End Class

    Public Class File
        Public ReadOnly Size As Long
        Friend Sub New(ByVal Length As Long)
            Size = Length
        End Sub
    End Class

    Public Class Folder
        Public ReadOnly Path As String
        Friend Sub New(ByVal FolderPath As String)
            Path = FolderPath
        End Sub

        Public ReadOnly Property SubFolders() As Folders
            Get
                SubFolders = New Folders
                For Each SubPath As String In Directory.GetDirectories(Path)
                    SubFolders.Add(New Folder(SubPath))
                Next
            End Get
        End Property
    End Class

    Public Class Folders
        Inherits System.Collections.ObjectModel.Collection(Of Folder)
    End Class

    Public Class Drive
        Private ReadOnly Info As DriveInfo
        Friend Sub New(ByVal DriveInformation As DriveInfo)
            Info = DriveInformation
        End Sub

        Public ReadOnly Property DriveType() As DriveTypeConst
            Get
                Select Case Info.DriveType
                    Case IO.DriveType.Removable : Return DriveTypeConst.Removable
                    Case IO.DriveType.Fixed : Return DriveTypeConst.Fixed
                    Case IO.DriveType.Network : Return DriveTypeConst.Remote
                    Case IO.DriveType.CDRom : Return DriveTypeConst.CDRom
                    Case IO.DriveType.Ram : Return DriveTypeConst.RamDisk
                    Case Else : Return DriveTypeConst.UnknownType
                End Select
            End Get
        End Property

        ' "C" for C:\; a drive mounted at a folder, as on Linux, has no letter.
        Public ReadOnly Property DriveLetter() As String
            Get
                If Info.Name Like "[A-Za-z]:*" Then Return Info.Name.Substring(0, 1)
                Return ""
            End Get
        End Property

        ' DriveInfo does not tell which share a network drive maps, so it is empty, as for a local drive.
        Public ReadOnly Property ShareName() As String
            Get
                Return ""
            End Get
        End Property
    End Class

    Public Class Drives
        Inherits System.Collections.ObjectModel.Collection(Of Drive)
    End Class

End Namespace
