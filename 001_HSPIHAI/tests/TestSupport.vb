Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

' The plug-in's modules are shared state: the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A program run under Mono, with what it prints kept line by line.
''' </summary>
Public Class RunningProgram
    Implements IDisposable

    Private ReadOnly lines As New List(Of String)
    Public ReadOnly Proc As Process

    Public Sub New(exe As String, args As String, workDir As String)
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ " & args)
        psi.WorkingDirectory = workDir
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Proc = New Process()
        Proc.StartInfo = psi
        AddHandler Proc.OutputDataReceived, AddressOf Keep
        AddHandler Proc.ErrorDataReceived, AddressOf Keep
        Proc.Start()
        Proc.BeginOutputReadLine()
        Proc.BeginErrorReadLine()
    End Sub

    Private Sub Keep(sender As Object, e As DataReceivedEventArgs)
        If e.Data Is Nothing Then Return
        SyncLock lines
            lines.Add(e.Data)
        End SyncLock
    End Sub

    Public ReadOnly Property LineCount As Integer
        Get
            SyncLock lines
                Return lines.Count
            End SyncLock
        End Get
    End Property

    Public Function Output(Optional fromLine As Integer = 0) As String
        SyncLock lines
            Return String.Join(vbLf, lines.Skip(fromLine))
        End SyncLock
    End Function

    ''' <summary>
    ''' Waits until a line printed from line fromLine on contains text; answers that line.
    ''' </summary>
    Public Function WaitFor(text As String, Optional seconds As Integer = 30, Optional fromLine As Integer = 0) As String
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do
            SyncLock lines
                For i As Integer = fromLine To lines.Count - 1
                    If lines(i).Contains(text) Then Return lines(i)
                Next
            End SyncLock
            If Now > deadline Then Throw New TimeoutException("No line with [" & text & "] in:" & vbLf & Output())
            Thread.Sleep(100)
        Loop
    End Function

    Public Sub Send(line As String)
        Proc.StandardInput.WriteLine(line)
        Proc.StandardInput.Flush()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            If Not Proc.HasExited Then Proc.Kill()
            Proc.WaitForExit(10000)
        Catch ex As InvalidOperationException
        End Try
    End Sub
End Class

''' <summary>
''' The panel stand-in and the plug-in, started as a user starts them, with the HomeSeer
''' stand-in's pages on http://127.0.0.1:10400/.
''' </summary>
Public Class Rig
    Implements IDisposable

    Public Const PanelKey1 As String = "0011223344556677"
    Public Const PanelKey2 As String = "8899AABBCCDDEEFF"
    Public Panel As RunningProgram
    Public PanelPort As Integer
    Public PlugIn As RunningProgram
    Public ReadOnly Folder As String

    ''' <summary>
    ''' Makes a HomeSeer folder whose Config/HAI.ini points at a panel stand-in on a free port.
    ''' With withPanel False no panel listens there; settings of Nothing writes no HAI.ini.
    ''' </summary>
    Public Sub New(Optional withPanel As Boolean = True, Optional settings As Dictionary(Of String, String) = Nothing, Optional withIni As Boolean = True)
        Folder = Path.Combine(Path.GetTempPath(), "hs3-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(Folder, "Config"))
        PanelPort = FreePort()
        If withPanel Then
            Panel = New RunningProgram(RepoPath("stubs", "Panel", "bin", Configuration, "net48", "Panel.exe"), """" & RepoPath("stubs", "Panel", "panel.txt") & """ " & PanelPort, Folder)
            Panel.WaitFor("Listening on")
        End If
        If withIni Then
            Dim ini As New Dictionary(Of String, String) From {
                {"hai_address", "127.0.0.1"}, {"hai_port", CStr(PanelPort)}, {"hai_key1", PanelKey1}, {"hai_key2", PanelKey2},
                {"hai_protocol", "TCP"}, {"hai_commandWait", "300"}, {"logmode", "DEBUG"}, {"useMySQL", "False"}}
            If settings IsNot Nothing Then
                For Each kv In settings
                    ini(kv.Key) = kv.Value
                Next
            End If
            WriteIni(ini)
        End If
    End Sub

    Public Sub WriteIni(ini As Dictionary(Of String, String))
        File.WriteAllLines(Path.Combine(Folder, "Config", "HAI.ini"), {"[config]"}.Concat(ini.Select(Function(kv) kv.Key & "=" & kv.Value)))
    End Sub

    Public Function ReadIni(key As String) As String
        For Each line As String In File.ReadAllLines(Path.Combine(Folder, "Config", "HAI.ini"))
            If line.ToLower.StartsWith(key.ToLower & "=") Then Return line.Substring(key.Length + 1)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Starts the plug-in in the HomeSeer folder and waits until its InitIO has returned.
    ''' </summary>
    Public Function StartPlugIn() As String
        PlugIn = New RunningProgram(RepoPath("001_HSPIHAI", "src", "bin", Configuration, "net48", "HSPI_HAI.exe"), "", Folder)
        Return PlugIn.WaitFor("InitIO of HAI returned", 60)
    End Function

    Public Sub StopPlugIn()
        PlugIn.Dispose()
    End Sub

    Public Function HttpGet(pathAndQuery As String) As String
        Using wc As New WebClient()
            Return wc.DownloadString("http://127.0.0.1:10400/" & pathAndQuery)
        End Using
    End Function

    Public Function HttpPost(pathAndQuery As String, Optional body As String = "") As String
        Using wc As New WebClient()
            wc.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
            Return wc.UploadString("http://127.0.0.1:10400/" & pathAndQuery, body)
        End Using
    End Function

    ''' <summary>
    ''' The /devices line of the device of that name: ref, name, location, value, string, last change.
    ''' </summary>
    Public Function Device(name As String) As String()
        For Each line As String In HttpGet("devices").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim f() As String = line.TrimEnd(vbCr).Split(vbTab)
            If f(1) = name Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Waits until the named device's field (3 value, 4 string, 2 location) reads the expected text.
    ''' </summary>
    Public Function WaitForDevice(name As String, field As Integer, expected As String, Optional seconds As Integer = 15) As String()
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do
            Dim d() As String = Device(name)
            If d IsNot Nothing AndAlso d(field) = expected Then Return d
            If Now > deadline Then Throw New TimeoutException("Device " & name & " field " & field & " is not " & expected & ": " & If(d Is Nothing, "missing", String.Join("|", d)))
            Thread.Sleep(200)
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If PlugIn IsNot Nothing Then PlugIn.Dispose()
        If Panel IsNot Nothing Then Panel.Dispose()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    ''' <summary>
    ''' The build configuration, read from this test assembly's folder (tests/bin/&lt;configuration&gt;/net48).
    ''' </summary>
    Public Shared ReadOnly Property Configuration As String
        Get
            Return New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)).Parent.Name
        End Get
    End Property

    Public Shared Function RepoPath(ParamArray parts() As String) As String
        Dim repo As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        Return Path.Combine({repo}.Concat(parts).ToArray())
    End Function
End Class
