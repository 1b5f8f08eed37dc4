' Formats sizes as readable text and gathers short reports on a file, a drive and a folder tree
' for the rest of the service. SetBytes turns a byte count into a GB, MB, KB or Bytes string, and
' each report routes its sizes through it. GetFolderSize resets two per-thread counters, then
' GetFolderSizeFunct walks the tree adding file lengths and bumping those counters. Most errors
' are written to Loging.txt beside the executable rather than thrown.
Option Compare Text

Module InfoHandeling

    ''' <summary>
    ''' Bytes is untyped, so the comparisons and division are late-bound. Thresholds are powers of
    ''' 1024 checked from largest down, e.g. 1536 fails the GB and MB tests and gives "1.50 KB".
    ''' Negative values land in the Bytes branch; input that fails to compare is logged and yields
    ''' "".
    ''' </summary>
    Public Function SetBytes(Bytes) As String
        Dim BytesInText = ""
        Try
            If Bytes >= 1073741824 Then
                BytesInText = Format((Bytes / 1024) / 1024 / 1024, "#0.00") & " GB"
                Return BytesInText
            End If
            If Bytes >= 1048576 Then
                BytesInText = Format((Bytes / 1024) / 1024, "#0.00") & " MB"
                Return BytesInText
            End If
            If Bytes >= 1024 Then
                BytesInText = Format(Bytes / 1024, "#0.00") & " KB"
                Return BytesInText
            End If
            If Bytes < 1024 Then
                ' Fix drops any fractional part, so 512.9 prints as "512 Bytes".
                BytesInText = Fix(Bytes) & " Bytes"
                Return BytesInText
            End If

        Catch ex As Exception
            AppendToLog(My.Application.Info.DirectoryPath & "\Loging.txt", "Error in: SetBytes " & Err.Description, "Service")
        End Try
        Return BytesInText
    End Function

    ''' <summary>
    ''' Nothing is caught here, so a failure to read the file propagates to the caller.
    ''' </summary>
    Public Function GetFileInfo(ByVal FilePath As String) As String

        GetFileInfo = ""
        Dim BestandInfo As IO.FileInfo
        BestandInfo = My.Computer.FileSystem.GetFileInfo(FilePath)
        GetFileInfo &= "Creation Time:" & CStr(BestandInfo.CreationTime) & vbNewLine
        GetFileInfo &= "LastAccessTime:" & CStr(BestandInfo.LastAccessTime) & vbNewLine
        GetFileInfo &= "Size:" & SetBytes(BestandInfo.Length) & vbNewLine

    End Function
    ''' <summary>
    ''' Uses the COM Scripting.FileSystemObject through late binding. Any failure, such as an
    ''' unknown or unready drive, is logged and turns the whole result into "Error reading disk".
    ''' </summary>
    Public Function CheckDiskSpace(ByVal ReadDisk As String) As String

        Dim ListDrive As Object
        CheckDiskSpace = ""
        Dim FSO As Object = Nothing
        Try
            FSO = CreateObject("Scripting.FileSystemObject")
            ListDrive = FSO.GetDrive(ReadDisk)
            CheckDiskSpace = CheckDiskSpace + "Volume: " + ListDrive.VolumeName + vbNewLine
            CheckDiskSpace &= "TotalSize: " & SetBytes(ListDrive.TotalSize) & vbNewLine
            CheckDiskSpace &= "FreeSpace: " & SetBytes(ListDrive.FreeSpace) & vbNewLine

        Catch ex As Exception
            AppendToLog(My.Application.Info.DirectoryPath & "\Loging.txt", "Error in: CheckDiskSpace " & Err.Description, "Service")
            CheckDiskSpace = "Error reading disk"
            Err.Clear()
        End Try
        Return CheckDiskSpace

    End Function

    ''' <summary>
    ''' These counters are filled by GetFolderSizeFunct and reset by each GetFolderSize call. Each
    ''' thread has its own, so requests counting at the same time don't mix them.
    ''' </summary>
    <ThreadStatic> Public FolderCount As Integer
    <ThreadStatic> Public FileCount As Integer

    Public Function GetFolderSize(ByVal DirPath As String, Optional ByVal IncludeSubFolders As Boolean = True) As String

        FileCount = 0
        FolderCount = 0
        GetFolderSize = "Size: " & SetBytes(GetFolderSizeFunct(DirPath, IncludeSubFolders)) & vbNewLine
        GetFolderSize &= "Files: " & FileCount & vbNewLine
        GetFolderSize &= "Folders: " & FolderCount


    End Function

    ''' <summary>
    ''' Returns the summed byte length of the files and counts every directory it visits, the
    ''' starting one included.
    ''' </summary>
    Public Function GetFolderSizeFunct(ByVal DirPath As String, Optional ByVal IncludeSubFolders As Boolean = True) As Long

        Dim FileSize As Long
        Dim DirInfo As New IO.DirectoryInfo(DirPath)

        Try
            FolderCount += 1

            For Each FileInfo As IO.FileInfo In DirInfo.GetFiles
                FileSize += FileInfo.Length
                FileCount += 1
            Next

            If IncludeSubFolders Then
                For Each SubDirInfo As IO.DirectoryInfo In DirInfo.GetDirectories
                    ' The nested call leaves IncludeSubFolders at its default of True, so every
                    ' level below the first is always searched.
                    FileSize += GetFolderSizeFunct(SubDirInfo.FullName)
                Next
            End If
        Catch ex As Exception
            AppendToLog(My.Application.Info.DirectoryPath & "\Loging.txt", "Error in: GetFolderSizeFunct" & Err.Description, "Service")
        End Try

        Return FileSize

    End Function

End Module
