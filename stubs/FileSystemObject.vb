' Stand-in for Windows' scripting run-time COM object Scripting.FileSystemObject, which can't be
' had off Windows. InfoHandeling.CheckDiskSpace makes it by CreateObject and calls GetDrive only;
' the drive's name and sizes are read for real from System.IO.DriveInfo.

Imports System.Runtime.InteropServices

<ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject

    ''' <summary>
    ''' The drive whose name is DriveSpec; throws where there is none, as the real one does.
    ''' </summary>
    Public Function GetDrive(ByVal DriveSpec As String) As Drive
        For Each Info As IO.DriveInfo In IO.DriveInfo.GetDrives
            If Info.Name = DriveSpec Then Return New Drive(Info)
        Next
        Throw New IO.DriveNotFoundException(DriveSpec)
    End Function

End Class

Public Class Drive

    Public ReadOnly VolumeName As String
    Public ReadOnly TotalSize As Long
    ' The space free to the user.
    Public ReadOnly FreeSpace As Long

    Public Sub New(ByVal Info As IO.DriveInfo)
        VolumeName = Info.VolumeLabel
        TotalSize = Info.TotalSize
        FreeSpace = Info.AvailableFreeSpace
    End Sub

End Class
