Option Compare Text

Module Variabelen

    ''' <summary>
    ''' The [Security] and [webserver] settings, read by Service1 from settings.ini.
    ''' </summary>
    Public ShowHiddenFiles As Boolean
    Public ShowHiddenFolders As Boolean
    Public LockInDirectory As String = ""
    Public LockOutDirectory As String = ""
    Public LockIpAdress As String = ""
    Public LokalIpRange As String = ""
    Public DebugLevel As Integer

    ''' <summary>
    ''' The value of Key=Value under [Section] in IniFile, or DefaultValue where the file, the
    ''' section or the key is missing. Names are matched without regard to case.
    ''' </summary>
    Public Function GetFromIni(ByVal IniFile As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        If Not IO.File.Exists(IniFile) Then Return DefaultValue
        Dim InSection As Boolean = False
        For Each Line As String In IO.File.ReadAllLines(IniFile)
            Line = Trim(Line)
            If Line.StartsWith("[") Then
                InSection = (Line = "[" & Section & "]")
            ElseIf InSection Then
                Dim Pair() As String = Split(Line, "=", 2)
                If Pair.Length = 2 AndAlso Trim(Pair(0)) = Key Then Return Trim(Pair(1))
            End If
        Next
        Return DefaultValue
    End Function

    Private LogLock As New Object

    ''' <summary>
    ''' Appends one line with the date and time, the source and the text to LogFile, creating it.
    ''' </summary>
    Public Sub AppendToLog(ByVal LogFile As String, ByVal Text As String, ByVal Source As String)
        SyncLock LogLock
            IO.File.AppendAllText(LogFile, Format(Now, "yyyy-MM-dd HH:mm:ss") & " " & Source & ": " & Text & vbNewLine)
        End SyncLock
    End Sub

End Module
