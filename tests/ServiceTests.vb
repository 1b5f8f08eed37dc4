Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the service as Service1 does, with settings.ini beside StartServer.exe, and asks it over
''' HTTP on 127.0.0.1. Each start takes a port of its own, since a start keeps its port bound.
''' </summary>
Public Class ServiceTests
    Inherits Service1

    ''' <summary>
    ''' Shared by all tests. Start increments it before use, so the first start listens on 7171.
    ''' </summary>
    Private Shared Port As Integer = 7170
    ''' <summary>
    ''' settings.ini and Loging.txt live in the folder of the assembly that holds Service1.
    ''' </summary>
    Private Shared ReadOnly AppFolder As String = IO.Path.GetDirectoryName(GetType(Service1).Assembly.Location)
    Private Shared ReadOnly Media As String = IO.Path.Combine(IO.Path.GetTempPath(), "StartServerTests")

    ''' <summary>
    ''' Builds the tree that the size and listing tests count: a.txt (5 bytes), .hidden.txt (1),
    ''' sub/b.txt (3), plus the empty .hiddendir.
    ''' </summary>
    Shared Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(Media, "sub"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Media, ".hiddendir"))
        IO.File.WriteAllText(IO.Path.Combine(Media, "a.txt"), "hello")
        IO.File.WriteAllText(IO.Path.Combine(Media, ".hidden.txt"), "x")
        IO.File.WriteAllText(IO.Path.Combine(Media, "sub", "b.txt"), "abc")
    End Sub

    ''' <summary>
    ''' Writes a fresh settings.ini and deletes the old log, so Log() shows only this start. It then
    ''' starts the inherited service on the next port.
    ''' </summary>
    Private Sub Start(Optional ByVal Security As String = "", Optional ByVal DebugLevel As Integer = 0)
        Port += 1
        ' Security is inserted as raw lines under [Security]. [WebServer] still matches because
        ' GetFromIni compares names without regard to case.
        IO.File.WriteAllText(IO.Path.Combine(AppFolder, "settings.ini"), "[Security]" & vbLf & Security & vbLf &
            "[WebServer]" & vbLf & "Port=" & Port & vbLf & "DebugLevel=" & DebugLevel & vbLf)
        IO.File.Delete(IO.Path.Combine(AppFolder, "Loging.txt"))
        OnStart(Nothing)
    End Sub

    Private Shared Function Log() As String
        Return IO.File.ReadAllText(IO.Path.Combine(AppFolder, "Loging.txt"))
    End Function

    ''' <summary>
    ''' The whole answer, status line and headers included.
    ''' </summary>
    Private Shared Function Ask(ByVal Command As String, Optional ByVal Path As String = Nothing) As String
        ' The path is escaped so that "/" and spaces travel intact. The server unescapes it only
        ' after splitting at "?path=".
        If Path IsNot Nothing Then Command &= "?path=" & Uri.EscapeDataString(Path)
        ' The empty line ends the server's receive loop.
        Return Send("GET /" & Command & " HTTP/1.0" & vbCrLf & vbCrLf)
    End Function

    Private Shared Function Send(ByVal Request As String) As String
        ' Connects to the current Port, so Ask always reaches the latest Start.
        Using Client As New TcpClient("127.0.0.1", Port)
            Dim Bytes As Byte() = Text.Encoding.ASCII.GetBytes(Request)
            Client.GetStream.Write(Bytes, 0, Bytes.Length)
            ' ReadToEnd returns because the server closes the socket after each answer.
            Return New IO.StreamReader(Client.GetStream).ReadToEnd
        End Using
    End Function

    <Fact>
    Public Sub StartListensOnThePortAndAnswersItsAddresses()
        Start()
        Assert.Contains("Service: Listening @: 127.0.0.1:" & Port, Log())
        Dim Answer As String = Ask("ip")
        Assert.StartsWith("HTTP/1.0 200 OK", Answer)
        Assert.Contains("<ip>127.0.0.1</ip>", Answer)
    End Sub

    <Fact>
    Public Sub StopIsLogged()
        Start()
        OnStop()
        Assert.Contains("Service: Stop server", Log())
    End Sub

    <Fact>
    Public Sub ListShowsHiddenEntriesOnlyWhenSet()
        ' Hidden files are shown, hidden folders are not.
        Start("ShowHiddenFiles=True" & vbLf & "ShowHiddenFolders=False")
        Dim Answer As String = Ask("list", Media)
        ' The header block is followed directly by "sub" and then the files, so folders come
        ' before files and "sub" is the only folder listed.
        Assert.Contains(vbCrLf & vbCrLf & "<folder>sub</folder>" & vbCrLf & "<file>", Answer)
        Assert.Contains("<file>a.txt</file>" & vbCrLf, Answer)
        Assert.Contains("<file>.hidden.txt</file>" & vbCrLf, Answer)
        Assert.DoesNotContain(".hiddendir", Answer)

        ' The lowercase key still matches. ShowHiddenFiles is absent here, so the hidden file
        ' disappears.
        Start("showhiddenfolders=true")
        Answer = Ask("list", Media)
        Assert.Contains("<folder>.hiddendir</folder>", Answer)
        Assert.Contains("<file>a.txt</file>", Answer)
        Assert.DoesNotContain(".hidden.txt", Answer)
    End Sub

    <Fact>
    Public Sub FileAnswersTheFilesBytes()
        Start()
        Dim Answer As String = Ask("file", IO.Path.Combine(Media, "a.txt"))
        Assert.StartsWith("HTTP/1.0 200 OK", Answer)
        ' 5 is the length of "hello", and the raw bytes follow the blank line.
        Assert.EndsWith("Content-Length: 5" & vbCrLf & vbCrLf & "hello", Answer)
    End Sub

    <Fact>
    Public Sub FileInfoAnswersTheFilesTimesAndSize()
        Start()
        Dim Answer As String = Ask("fileinfo", IO.Path.Combine(Media, "a.txt"))
        Assert.Contains("Creation Time:", Answer)
        Assert.Contains("Size:5 Bytes", Answer)
    End Sub

    <Fact>
    Public Sub FolderSizeCountsSubfolders()
        Start()
        ' 9 bytes is 5 + 1 + 3.
        Assert.EndsWith("Size: 9 Bytes" & vbCrLf & "Files: 3" & vbCrLf & "Folders: 3", Ask("foldersize", Media))

        ' A request counting a larger folder at the same time doesn't change these counts.
        Dim Many As String = Media & "Many"
        ' A thousand empty folders make the other count run long enough to overlap the loop below.
        For i = 1 To 1000
            IO.Directory.CreateDirectory(IO.Path.Combine(Many, CStr(i)))
        Next
        Dim Other As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() Ask("foldersize", Many))
        Do
            Assert.EndsWith("Files: 3" & vbCrLf & "Folders: 3", Ask("foldersize", Media))
        Loop Until Other.IsCompleted
    End Sub

    <Fact>
    Public Sub DiskAnswersTheDrivesVolumeAndSizes()
        Start()
        Dim Root As New IO.DriveInfo("/")
        Assert.EndsWith("Volume: " & Root.VolumeLabel & vbCrLf & "TotalSize: " & SetBytes(Root.TotalSize) & vbCrLf &
                        "FreeSpace: " & SetBytes(Root.AvailableFreeSpace) & vbCrLf, Ask("disk", "/"))
        ' A name that is not a drive is expected to yield the error text instead of sizes.
        Assert.EndsWith(vbCrLf & "Error reading disk", Ask("disk", "/nonexistent"))
    End Sub

    <Fact>
    Public Sub LockedPathsAreForbiddenAndMissingOnesNotFound()
        Dim Locked As String = IO.Path.Combine(Media, "sub")
        ' DebugLevel 1 makes the server log each request, which the last assertion checks.
        Start("LockInDirectory=" & Media & vbLf & "LockOutDirectory=/nowhere;" & Locked, DebugLevel:=1)
        Assert.StartsWith("HTTP/1.0 200 OK", Ask("list", Media))
        ' The temp folder is the parent of Media, so it lies outside LockInDirectory.
        Assert.StartsWith("HTTP/1.0 403 Forbidden", Ask("list", IO.Path.GetTempPath()))
        ' A sibling that shares Media's prefix is rejected by the separator-terminated comparison.
        Assert.StartsWith("HTTP/1.0 403 Forbidden", Ask("list", Media & "2"))
        ' The file itself is not listed in LockOutDirectory. Walking up reaches the locked "sub".
        Assert.StartsWith("HTTP/1.0 403 Forbidden", Ask("fileinfo", IO.Path.Combine(Locked, "b.txt")))
        ' A missing path inside the allowed area gives 404, not 403.
        Assert.StartsWith("HTTP/1.0 404 Not Found", Ask("list", IO.Path.Combine(Media, "missing")))
        Assert.StartsWith("HTTP/1.0 404 Not Found", Ask("nothing", Media))
        Assert.Contains("Server: Request from 127.0.0.1: /list?path=", Log())
    End Sub

    <Fact>
    Public Sub OtherClientAddressIsForbidden()
        ' The test client connects from 127.0.0.1.
        Start("LockIpAdress=127.0.0.2")
        Assert.StartsWith("HTTP/1.0 403 Forbidden", Ask("ip"))
    End Sub

    <Fact>
    Public Sub BadRequestIsLoggedAndTheServiceGoesOn()
        Start()
        ' The request line has no space, so HandleConnection throws, logs the error and closes the
        ' socket without answering.
        Assert.Equal("", Send("nonsense" & vbCrLf & vbCrLf))
        Assert.Contains("Server: Error in: HandleConnection", Log())
        Assert.StartsWith("HTTP/1.0 200 OK", Ask("ip"))
    End Sub

End Class
