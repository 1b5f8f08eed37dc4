' Runs as a Windows service that listens for TCP connections on every IPv4 address of the host and
' hands each one to a Server on its own thread. OnStart loads security settings from settings.ini,
' then GetAdresses starts one StartServer listener thread per address. Each listener binds, then
' loops accepting sockets until OnStop sets the shared DoStop flag. All threads are background
' threads, so they do not keep the process alive once the service stops.
Option Compare Text

Imports System.ServiceProcess
Imports System.Resources
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
    ''' <summary>
    ''' Shared by OnStop and every listener loop. It is checked only between accepted connections,
    ''' because Accept blocks.
    ''' </summary>
    Public DoStop As Boolean = False

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()

        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"

    End Sub
    Protected Overrides Sub OnStart(ByVal args() As String)
        Variabelen.ShowHiddenFiles = CBool(Variabelen.GetFromIni(My.Application.Info.DirectoryPath & "\settings.ini", "Security", "ShowHiddenFiles", "False"))
        Variabelen.ShowHiddenFolders = CBool(Variabelen.GetFromIni(My.Application.Info.DirectoryPath & "\settings.ini", "Security", "ShowHiddenFolders", "False"))
        Variabelen.LockInDirectory = Variabelen.GetFromIni(My.Application.Info.DirectoryPath & "\settings.ini", "Security", "LockInDirectory", "")
        ' Semicolons are added at both ends so every entry, the first and last included, sits
        ' between delimiters.
        Variabelen.LockOutDirectory = ";" & Variabelen.GetFromIni(My.Application.Info.DirectoryPath & "\settings.ini", "Security", "LockOutDirectory", "") & ";"
        Variabelen.LockIpAdress = Variabelen.GetFromIni(My.Application.Info.DirectoryPath & "\settings.ini", "Security", "LockIpAdress", "")

        GetAdresses()


    End Sub

    Protected Overrides Sub OnStop()
        DoStop = True
        AppendToLog(My.Application.Info.DirectoryPath & "\Loging.txt", "Stop server", "Service")
    End Sub
    ''' <summary>
    ''' Also builds LokalIpRange, appending one &lt;ip&gt; element for each address it starts a
    ''' listener for.
    ''' </summary>
    Public Sub GetAdresses()
        Dim host As String
        Dim ipadr As System.Net.IPAddress()
        Dim i As Integer
        Dim t As Thread

        host = System.Net.Dns.GetHostName()
        ipadr = System.Net.Dns.GetHostAddresses(host)

        For i = 0 To UBound(ipadr)
            ' An IPv6 address text contains colons, so this keeps only IPv4 addresses, matching
            ' the InterNetwork socket used in StartServer.
            If InStr(ipadr(i).ToString, ":") = 0 Then
                Variabelen.LokalIpRange &= "<ip>" & ipadr(i).ToString & "</ip>"
                ' Each pass has its own address, so the lambda keeps this one however late the thread runs.
                Dim address As IPAddress = ipadr(i)
                t = New Thread(Sub() StartServer(address)) ' create the thread
                t.IsBackground = True
                t.Priority = ThreadPriority.AboveNormal
                t.Start()                   ' start the thread
                ' The half-second pause is repeated for each address, so startup slows as more
                ' IPv4 addresses are present.
                Thread.Sleep(500)           ' Give the thread some time to start

            End If
        Next
    End Sub


    Public Sub StartServer(ByVal address As IPAddress)
        ' The port comes from the webserver section and defaults to 7070. A non-numeric value
        ' makes Int32.Parse throw before anything is bound.
        Dim endPoint As New IPEndPoint(address, Int32.Parse(Variabelen.GetFromIni(My.Application.Info.DirectoryPath & "\settings.ini", "webserver", "port", "7070")))

        ' Every listener thread sets this same shared value in turn.
        Variabelen.DebugLevel = CInt(Variabelen.GetFromIni(My.Application.Info.DirectoryPath & "\settings.ini", "webserver", "DebugLevel", "0"))

        Dim mysocket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        AppendToLog(My.Application.Info.DirectoryPath & "\Loging.txt", "Listening @: " & endPoint.ToString, "Service")

        ' Bind the socket to the endpoint and makes it listen for connections.
        mysocket.Bind(endPoint)
        ' Allows up to five pending connections to wait before Accept takes them.
        mysocket.Listen(5)

        While Not DoStop
            ' accept a connection and create a server for it
            Dim accepted As Socket = mysocket.Accept()
            ' Each accepted socket gets its own Server, which is given the application directory
            ' and an empty string.
            Dim s As New Server(accepted, My.Application.Info.DirectoryPath, "")
            ' Create a new thread that starts executing in the new server
            Dim t As New Thread(New ThreadStart(AddressOf s.HandleConnection))
            t.IsBackground = True
            t.Priority = ThreadPriority.AboveNormal
            t.Start()

        End While

    End Sub

End Class
