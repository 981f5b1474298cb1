' Starts vsftpd on a fresh folder and an HttpListener on 127.0.0.1 for the tests, runs the built
' YCNetFtpTool.exe as its caller does, and stops both servers at the end.
' The ports are settings: FTP_PORT and HTTP_PORT, 2121 and 8089 when they are not set.
Public Class Servers
    Implements IDisposable

    Public ReadOnly FtpRoot As String = Path.Combine(Path.GetTempPath(), "ycftp-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Local As String = FtpRoot & "-local"
    Public ReadOnly FtpUrl As String = "ftp://127.0.0.1:" & Setting("FTP_PORT", "2121") & "/"
    Public ReadOnly HttpUrl As String = "http://127.0.0.1:" & Setting("HTTP_PORT", "8089") & "/"
    Public ReadOnly HttpFile As Byte() = Bytes(30000)
    Private ReadOnly Ftpd As Process
    Private ReadOnly Http As New HttpListener

    Public Sub New()
        Directory.CreateDirectory(FtpRoot)
        Directory.CreateDirectory(Local)
        Ftpd = Process.Start("/usr/sbin/vsftpd", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vsftpd.conf") & " -olisten_port=" & New Uri(FtpUrl).Port & " -oanon_root=" & FtpRoot)
        Http.Prefixes.Add(HttpUrl)
        Http.Start()
        Call New Threading.Thread(AddressOf Serve) With {.IsBackground = True}.Start()
        For i = 1 To 50
            Try
                Using Client As New Sockets.TcpClient("127.0.0.1", New Uri(FtpUrl).Port)
                    Exit For
                End Using
            Catch ex As Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Private Shared Function Setting(ByVal Name As String, ByVal DefaultValue As String) As String
        Return If(Environment.GetEnvironmentVariable(Name), DefaultValue)
    End Function

    Public Shared Function Bytes(ByVal Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Call New Random(Count).NextBytes(Data)
        Return Data
    End Function

    ' Serves HttpFile, with its Content-Length, for every request.
    Private Sub Serve()
        Do While Http.IsListening
            Dim Context = Http.GetContext()
            Context.Response.ContentLength64 = HttpFile.Length
            Context.Response.OutputStream.Write(HttpFile, 0, HttpFile.Length)
            Context.Response.Close()
        Loop
    End Sub

    ' Starts the program with the fields joined by tabs as ONE argument (none when there are no
    ' fields), waits for it to end, and returns the result it left in the setting.
    Public Function Run(ParamArray Fields() As String) As String
        Dim Exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "YCNetFtpTool.exe")
        Dim Arguments = """" & Exe & """" & If(Fields.Length > 0, " """ & String.Join(vbTab, Fields) & """", "")
        Using Program = Process.Start(New ProcessStartInfo("mono", Arguments) With {.UseShellExecute = False})
            If Not Program.WaitForExit(120000) Then
                Program.Kill()
                Assert.True(False, "YCNetFtpTool did not end: " & String.Join(" ", Fields))
            End If
            Assert.Equal(0, Program.ExitCode)
        End Using
        Return GetSetting("YCMedMain", "Default", "FtpInfo")
    End Function

    ' Runs an FTP job as anonymous on the path under the server's root.
    Public Function Job(ByVal Operation As String, ByVal ServerPath As String, ParamArray Fields() As String) As String
        Return Run({"YCMedMain", Operation, "anonymous", "x", FtpUrl & ServerPath}.Concat(Fields).ToArray())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Http.Close()
        Ftpd.Kill()
        Directory.Delete(FtpRoot, True)
        Directory.Delete(Local, True)
    End Sub
End Class
