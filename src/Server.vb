Option Compare Text

Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Answers one HTTP request, GET /COMMAND?path=PATH, about the machine's folders and files.
''' </summary>
Public Class Server

    ''' <summary>
    ''' The accepted socket for one request. HandleConnection reads the request from it, writes the
    ''' answer to it and closes it in its Finally block, so each Server instance serves one request
    ''' only.
    ''' </summary>
    Private Connection As Socket
    Private AppPath As String
    ''' <summary>
    ''' The base for the path parameter. IO.Path.Combine drops it when the unescaped path is rooted,
    ''' so "/tmp/x" stays "/tmp/x".
    ''' </summary>
    Private RootPath As String

    Public Sub New(ByVal Connection As Socket, ByVal AppPath As String, ByVal RootPath As String)
        Me.Connection = Connection
        Me.AppPath = AppPath
        Me.RootPath = RootPath
    End Sub

    ''' <summary>
    ''' Reads the request head, takes the URL, checks IsForbidden, runs the command and writes an
    ''' HTTP/1.0 answer with a byte count. On any exception it logs the error and sends nothing.
    ''' </summary>
    Public Sub HandleConnection()
        Try
            Dim Buffer(8191) As Byte
            Dim Request As String = ""
            Dim Received As Integer
            ' Stops when the peer closes (Receive gives 0) or when the blank line that ends the
            ' headers has arrived. Any request body is never read.
            Do
                Received = Connection.Receive(Buffer)
                Request &= Encoding.UTF8.GetString(Buffer, 0, Received)
            Loop Until Received = 0 OrElse InStr(Request, vbCrLf & vbCrLf) > 0

            Dim Client As String = CType(Connection.RemoteEndPoint, IPEndPoint).Address.ToString
            ' Takes the second space-separated field of the first line, so "GET /list?path=%2Ftmp
            ' HTTP/1.0" gives "/list?path=%2Ftmp". A line with no space, such as "nonsense", makes
            ' index 1 throw.
            Dim Url As String = Split(Split(Request, vbCrLf)(0), " ")(1)
            If Variabelen.DebugLevel > 0 Then
                AppendToLog(AppPath & "\Loging.txt", "Request from " & Client & ": " & Url, "Server")
            End If

            ' The limit of 2 splits at the first "?path=" only. Without one, Parts has a single
            ' element and FilePath stays "".
            Dim Parts() As String = Split(Url, "?path=", 2)
            Dim FilePath As String = ""
            If Parts.Length > 1 Then FilePath = IO.Path.Combine(RootPath, Uri.UnescapeDataString(Parts(1)))

            Dim Status As String = "200 OK"
            Dim ContentType As String = "text/plain"
            Dim Answer As String = Nothing
            Dim Body As Byte() = Nothing
            ' The check runs before any command, so a locked client gets 403 even for "ip", which
            ' has no path.
            If IsForbidden(Client, FilePath) Then
                Status = "403 Forbidden"
            Else
                ' Mid drops the leading "/". Option Compare Text lets "LIST" match "list". Any
                ' other command leaves both Answer and Body as Nothing.
                Select Case Mid(Parts(0), 2)
                    Case "list"
                        If IO.Directory.Exists(FilePath) Then
                            Dim Folder As New IO.DirectoryInfo(FilePath)
                            Answer = ListEntries(Folder.GetDirectories, "folder", Variabelen.ShowHiddenFolders) &
                                ListEntries(Folder.GetFiles, "file", Variabelen.ShowHiddenFiles)
                        End If
                    Case "file"
                        If IO.File.Exists(FilePath) Then
                            Body = IO.File.ReadAllBytes(FilePath)
                            ContentType = "application/octet-stream"
                        End If
                    Case "fileinfo"
                        If IO.File.Exists(FilePath) Then Answer = GetFileInfo(FilePath)
                    Case "foldersize"
                        If IO.Directory.Exists(FilePath) Then Answer = GetFolderSize(FilePath)
                    Case "disk"
                        Answer = CheckDiskSpace(FilePath)
                    Case "ip"
                        Answer = Variabelen.LokalIpRange
                End Select
                If Answer Is Nothing AndAlso Body Is Nothing Then Status = "404 Not Found"
            End If
            ' Error answers carry their status text as the body, for example "404 Not Found".
            If Body Is Nothing Then Body = Encoding.UTF8.GetBytes(If(Answer, Status))

            ' Content-Length is the byte count of Body, not a character count.
            Connection.Send(Encoding.ASCII.GetBytes("HTTP/1.0 " & Status & vbCrLf & "Content-Type: " & ContentType & vbCrLf &
                "Content-Length: " & Body.Length & vbCrLf & vbCrLf))
            Connection.Send(Body)
        Catch ex As Exception
            ' Errors are logged whatever DebugLevel is.
            AppendToLog(AppPath & "\Loging.txt", "Error in: HandleConnection " & ex.Message, "Server")
        Finally
            Connection.Close()
        End Try
    End Sub

    ''' <summary>
    ''' One line a name, as &lt;Tag&gt;NAME&lt;/Tag&gt;; hidden entries only when ShowHidden is True.
    ''' </summary>
    Private Function ListEntries(ByVal Entries As IO.FileSystemInfo(), ByVal Tag As String, ByVal ShowHidden As Boolean) As String
        ' An empty array yields "".
        ListEntries = ""
        For Each Entry As IO.FileSystemInfo In Entries
            ' On Unix, .NET reports names starting with "." as Hidden, and the tests rely on this.
            If ShowHidden OrElse (Entry.Attributes And IO.FileAttributes.Hidden) = 0 Then
                ' vbNewLine is CRLF.
                ListEntries &= "<" & Tag & ">" & Entry.Name & "</" & Tag & ">" & vbNewLine
            End If
        Next
    End Function

    ''' <summary>
    ''' True when LockIpAdress is set and isn't the client's, when LockInDirectory is set and the
    ''' full path isn't it or inside it, or when the path or a folder above it stands in
    ''' LockOutDirectory as ";" &amp; folder &amp; ";".
    ''' </summary>
    Private Function IsForbidden(ByVal Client As String, ByVal FilePath As String) As Boolean
        ' The IP lock is checked first and does not depend on the path.
        If Variabelen.LockIpAdress <> "" AndAlso Variabelen.LockIpAdress <> Client Then Return True
        If FilePath = "" Then Return False

        ' GetFullPath resolves ".." segments, so both checks below compare normalized paths.
        Dim Folder As String = IO.Path.GetFullPath(FilePath)
        Dim Separator As Char = IO.Path.DirectorySeparatorChar
        If Variabelen.LockInDirectory <> "" Then
            Dim LockIn As String = IO.Path.GetFullPath(Variabelen.LockInDirectory).TrimEnd(Separator) & Separator
            ' Ending both paths with a separator makes the prefix test whole-segment: "/t/Media2/"
            ' does not start with "/t/Media/". Comparison ignores case.
            If InStr(Folder.TrimEnd(Separator) & Separator, LockIn) <> 1 Then Return True
        End If
        ' Each pass drops the last segment. At the root, GetDirectoryName gives Nothing, which VB
        ' treats as equal to "", so the loop ends.
        Do While Folder <> ""
            ' The ";" on both sides stops partial matches: ";/a/sub;" is not found in
            ' ";/a/subway;".
            If InStr(Variabelen.LockOutDirectory, ";" & Folder & ";") > 0 Then Return True
            Folder = IO.Path.GetDirectoryName(Folder)
        Loop
        Return False
    End Function

End Class
