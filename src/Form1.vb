' Runs FTP and HTTP transfers driven by a tab-separated command line, inside a Windows form.
' Form1_Load splits the command line into an operation, credentials, a server URL and optional
' fields, stores some of them in shared fields, and dispatches to a directory, listing, file,
' upload or download routine. Each routine reports its outcome through SaveSetting under AppTitle,
' section "Default" and key RegKey, which Load clears first. The value written is a status
' message, a size or a progress value. Load then ends the application, so the form appears only
' while a routine shows it.
Imports System.Net
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Public Class Form1
    Dim AppTitle As String = "YCMedMain"
    ''' <summary>
    ''' Every outcome is written to this one key, so each new write replaces the last one.
    ''' </summary>
    Const RegKey = "FtpInfo"
    Dim ShowUI As Boolean
    Dim UpFilename As String
    Dim FtpUser As String
    Dim FtpPWD As String
    Dim LocFile As String
    Dim KeepAlive As Boolean
    ''' <summary>
    ''' Set again on every GetFileSize call, so it only ever holds the most recent SIZE request.
    ''' </summary>
    Dim MyFtpGetSize As FtpWebRequest
    ''' <summary>
    ''' Installed as the certificate callback by SafeHttpDownFile. It accepts a server certificate
    ''' only when SslPolicyErrors reports nothing, so a name mismatch or chain problem makes the
    ''' HTTPS request fail.
    ''' </summary>
    Public Function CheckValidationResult(ByVal Sender As Object, ByVal Certificate As X509Certificate, ByVal Chain As X509Chain, ByVal Errors As SslPolicyErrors) As Boolean
        Return Errors = SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Maps Operation "make", "del" and "ren" to MKD, RMD and RENAME on the given URL. Any
    ''' exception, including an FTP error reply from GetResponse, leads to the failure message for
    ''' that operation. An Operation outside the three names writes no message either way.
    ''' </summary>
    Private Function DirOperation(ByVal username As String, ByVal pwd As String, ByVal SrvUrl As String, Optional ByVal NewFold As String = "", Optional ByVal Operation As String = "make")
        Try
            ' The serverUri parameter should use the ftp:// scheme.
            Dim request As FtpWebRequest = FtpWebRequest.Create(SrvUrl)
            Dim credential As New NetworkCredential(username, pwd)
            request.Credentials = credential
            Select Case Operation
                Case "make"
                    request.Method = "MKD"
                Case "del"
                    request.Method = "RMD"
                Case "ren"
                    If SrvUrl <> "" Then
                        request.Method = "RENAME"
                        request.RenameTo = NewFold
                    End If

            End Select

            ' Sending the command happens here, so a rejected command surfaces as an exception and
            ' skips the success messages.
            Dim response As FtpWebResponse = request.GetResponse()
            response.Close()
            Select Case Operation
                Case "make"
                    SaveSetting(AppTitle, "Default", RegKey, "文件夹创建成功")
                Case "del"
                    SaveSetting(AppTitle, "Default", RegKey, "文件夹删除成功")
                Case "ren"
                    SaveSetting(AppTitle, "Default", RegKey, "文件夹更名成功")
            End Select
        Catch ex As Exception
            Select Case Operation
                Case "make"
                    SaveSetting(AppTitle, "Default", RegKey, "文件夹创建失败")
                Case "del"
                    SaveSetting(AppTitle, "Default", RegKey, "文件夹删除失败")
                Case "ren"
                    SaveSetting(AppTitle, "Default", RegKey, "文件夹更名失败(根目录通常会失败")
            End Select
        End Try
    End Function

    ''' <summary>
    ''' Downloads the whole listing as UTF-8 text and writes it to SaveListTxt. Because the writer
    ''' is built after the listing arrives, an empty or invalid SaveListTxt still fetches the
    ''' listing but ends in the failure message.
    ''' </summary>
    Private Function FtpListFolders(ByVal username As String, ByVal pwd As String, ByVal SrvFold As String, Optional ByRef ListBox As ListBox = Nothing, Optional ByVal SaveListTxt As String = "", Optional ByVal ListDetail As Boolean = True)
        Dim ListStr As String
        Try
            Dim request As FtpWebRequest = FtpWebRequest.Create(SrvFold)
            Dim credential As New NetworkCredential(username, pwd)
            request.Credentials = credential
            ' True sends LIST, with details; False sends NLST, which returns names only.
            If ListDetail Then
                request.Method = "LIST"
            Else
                request.Method = "NLST"
            End If
            Dim response As FtpWebResponse = request.GetResponse()
            Dim ftpStream = response.GetResponseStream
            Dim sr As New IO.StreamReader(ftpStream, Encoding.UTF8)
            ' ReadToEnd keeps the complete listing in memory before any of it is written out.
            ListStr = sr.ReadToEnd()
            response.Close()
            sr.Close()
            sr.Dispose()
            sr = Nothing
            ' Overwrites the target file, in UTF-8 as the listing was read.
            Dim Wrt As New IO.StreamWriter(SaveListTxt, False, Encoding.UTF8)
            Wrt.Write(ListStr)
            Wrt.Flush()
            Wrt.Close()
            Wrt.Dispose()
            Wrt = Nothing
            SaveSetting(AppTitle, "Default", RegKey, "当前Ftp目录列举成功")
        Catch ex As Exception
            SaveSetting(AppTitle, "Default", RegKey, "当前Ftp目录列举失败")
        End Try
    End Function
    ''' <summary>
    ''' 文件到本地路径下载有进度
    ''' </summary>
    ''' <param name="Str_Path">服务器文件路径</param>
    ''' <param name="Local_Path">本地文件路径</param>
    ''' <param name="Str_UserName">FTP用户名</param>
    ''' <param name="Str_Password">FTP用户密码</param>
    Public Function VBNetFtpDownLoadFileProg(ByVal Str_Path As String, ByVal Local_Path As String, ByVal Str_UserName As String, ByVal Str_Password As String)
        ' The form is shown with the URL only when ShowUI is set; otherwise the progress bar is
        ' still updated on the hidden form.
        If ShowUI Then
            Me.Text = "文件下载"
            LServFile.Text = "网络文件Url：" + Str_Path
            Me.Show()
        End If
        Dim reqFTP As FtpWebRequest
        reqFTP = FtpWebRequest.Create(Str_Path)
        ''用户名和密码
        reqFTP.Credentials = New NetworkCredential(Str_UserName, Str_Password)
        reqFTP.KeepAlive = False
        reqFTP.UseBinary = True
        reqFTP.Method = WebRequestMethods.Ftp.DownloadFile
        ' The size is asked for with a separate request while this download response is already
        ' open.
        Using response As FtpWebResponse = reqFTP.GetResponse
            Progressbar1.Minimum = 0
            Using remoteStream = response.GetResponseStream
                '文件总大小
                KeepAlive = False
                ' The total size comes from a separate SIZE request; GetFileSize builds a fresh
                ' one on every call.
                Progressbar1.Maximum = GetFileSize(Str_Path, Str_UserName, Str_Password, KeepAlive)
                Using localStream As New IO.FileStream(Local_Path, IO.FileMode.Create)

                    ' Copies in 2 KB chunks, which is the same step size the progress test below
                    ' relies on.
                    Dim bufferSize As Integer = 2 * 1024
                    Dim buffer(bufferSize - 1) As Byte
                    Dim contentLen As Integer = 0
                    Do
                        ' Read returns 0 at the end of the stream; the zero-byte Write that
                        ' follows has no effect, and the loop condition then stops.
                        contentLen = remoteStream.Read(buffer, 0, buffer.Length)
                        localStream.Write(buffer, 0, contentLen)

                        ' Value moves by the bytes read and is set to Maximum once fewer than 2048
                        ' remain, so it never goes past Maximum.
                        If Progressbar1.Maximum > Progressbar1.Value + 2047 Then
                            Progressbar1.Value += contentLen
                        Else
                            Progressbar1.Value = Progressbar1.Maximum
                        End If
                        ' DoEvents lets the form repaint and handle input while this loop blocks
                        ' the UI thread.
                        Application.DoEvents()
                    Loop While contentLen <> 0
                    remoteStream.Close()
                    localStream.Flush()
                    localStream.Close()
                End Using
                remoteStream.Close()
            End Using
            response.Close()
            Me.Hide()
        End Using
    End Function
    ''' <summary>
    ''' 获取上传的文件大小
    ''' </summary>
    ''' <param name="filename">FTP服务器上文件的绝对路径，如 ftp://horde/file</param>
    ''' <returns>返回文件大小，单位为 Byte</returns>
    Public Function GetFileSize(ByVal filename As String, ByVal Str_UserName As String, ByVal Str_Password As String, ByRef KeepAlive As Boolean) As Long
        ' Returns the ContentLength of the server's reply to SIZE. A missing file or a refused
        ' command makes GetResponse throw, and nothing here catches it, so the exception reaches
        ' the caller.
        Dim tSize As Long   '接收返回的文件大小
        Dim response As FtpWebResponse

        ' A sent request cannot be sent again, so each call builds a new SIZE request.
        MyFtpGetSize = WebRequest.Create(filename)
        MyFtpGetSize.Credentials = New NetworkCredential(Str_UserName, Str_Password)
        MyFtpGetSize.Method = "SIZE"

        response = MyFtpGetSize.GetResponse()
        tSize = response.ContentLength      '将获取到的长度赋给函数
        response.Close()

        Return tSize
    End Function
    Private Function FtpDownloadFile(ByVal username As String, ByVal pwd As String, ByVal SrvFile As String, ByVal LocFile As String, Optional ByVal BackMode As Boolean = True) As Boolean
        ' Declared with upper bound 1024, so it holds 1025 bytes; the reads below use only 1024 of
        ' them.
        Dim buffer(1024) As Byte
        Dim ReadBytes As Integer
        ' With ShowUI set, the progress download handles everything, and neither fallback path
        ' below runs.
        If ShowUI Then
            VBNetFtpDownLoadFileProg(SrvFile, LocFile, username, pwd)
        Else
            ' A nonzero RunMode from Load arrives here as True. The WebClient attempt returns on
            ' success; if it fails, the exception is swallowed and control falls through to the
            ' FtpWebRequest path.
            If BackMode Then

                '后台下载。猜想，后台下载使用webclient，前台使用FTP VB.NET下载使用webclient
                Dim FtpSender As New WebClient
                FtpSender.Credentials = New NetworkCredential(username, pwd)

                Try
                    FtpSender.DownloadFile(SrvFile, LocFile)
                    SaveSetting(AppTitle, "Default", RegKey, "文件下载成功")

                    Exit Function
                Catch ex As Exception
                End Try
            End If

            '后台使用FTP协议下载，所以中文用户名下载会报错
            Try
                ' Wrapping the string in Uri means a malformed address throws here and is reported
                ' through the failure message.
                Dim request As FtpWebRequest = FtpWebRequest.Create(New Uri(SrvFile))
                Dim credential As New NetworkCredential(username, pwd)
                request.Credentials = credential
                request.Method = WebRequestMethods.Ftp.DownloadFile
                request.UseBinary = True
                ' Using closes the file and the response also when a read fails.
                Using response As FtpWebResponse = request.GetResponse()
                    Dim fileStream = response.GetResponseStream
                    Using MyFileStream As New System.IO.FileStream(LocFile, IO.FileMode.Create)
                        Do
                            ReadBytes = fileStream.Read(buffer, 0, 1024)
                            MyFileStream.Write(buffer, 0, ReadBytes)
                        Loop Until ReadBytes <= 0

                        With MyFileStream
                            .Close()
                        End With
                    End Using
                    response.Close()
                End Using
                SaveSetting(AppTitle, "Default", RegKey, "文件下载成功")
            Catch ex As Exception
                SaveSetting(AppTitle, "Default", RegKey, "文件下载失败")
            End Try
        End If
    End Function
    ''' <summary>
    ''' Polls the server-side size of UpFilename every three seconds and shows it as a percentage of
    ''' the local LocFile size. Example: 50,000 of 200,000 bytes gives 25. The loop stops once the
    ''' bar value reaches 100.
    ''' </summary>
    Private Sub GetFtpUpSize()
        Dim filesize As Double
        Dim Locfilesize As Double = FileLen(LocFile)
        KeepAlive = True
        Do
            filesize = GetFileSize(UpFilename, FtpUser, FtpPWD, KeepAlive)
            System.Threading.Thread.Sleep(3000)
            Progressbar1.Value = CInt(filesize * 100 / Locfilesize)
            Application.DoEvents()

        Loop While Progressbar1.Value <= 99

    End Sub
    ''' <summary>
    ''' Repeats the upload until the remote size is within 5 bytes of the local size, allowing at
    ''' most 11 attempts. Example: local 1000 and remote 996 differ by 4, so the upload counts as a
    ''' success. Load passes its eighth field as ShowUI and RunMode as TimeOut.
    ''' </summary>
    Private Function FtpFileUploader(ByVal username As String, ByVal pwd As String, ByVal SrvFile As String, ByVal LocalFile As String, Optional ByVal ShowUI As Boolean = False, Optional ByVal TimeOut As Integer = 3000) As Boolean

        Dim Locfilesize As Double = FileLen(LocalFile)
        Dim filesize As Double = 0
        Dim i As Integer = 0
        Do
            ' Errors in an attempt are skipped, so a failed upload simply leads to the size check
            ' and possibly another attempt.
            On Error Resume Next
            My.Computer.Network.UploadFile(LocalFile, SrvFile, username, pwd, ShowUI, TimeOut)
            ' The "getS" call writes the SIZE reply into filesize by reference. If the call fails,
            ' filesize keeps its previous value, which starts at 0 and forces a retry.
            FtpFileOperation(username, pwd, SrvFile, "", "getS", filesize)
            i += 1
        Loop While Locfilesize - filesize > 5 And i <= 10

        Me.Hide()
        If Locfilesize - filesize > 5 Then
            SaveSetting(AppTitle, "Default", RegKey, "文件上传失败")
        Else
            SaveSetting(AppTitle, "Default", RegKey, "文件上传成功")
        End If
    End Function
    ''' <summary>
    ''' Maps "delF", "getS" and "renF" to DELE, SIZE and RENAME. For "getS", the stored value is the
    ''' size itself rather than a message. On failure it stores RespSize, which is still 0. Any
    ''' other operation name, or "renF" with an empty NewName, leaves the request's default method
    ''' in place and writes nothing.
    ''' </summary>
    Private Function FtpFileOperation(ByVal username As String, ByVal pwd As String, ByVal SrvFile As String, ByVal NewName As String, Optional ByVal Operation As String = "delF", Optional ByRef filesize As Double = 0) As Boolean
        Dim RespSize As Double
        Try
            ' The serverUri parameter should use the ftp:// scheme.
            ' It contains the name of the server file that is to be deleted.
            ' Example: ftp://contoso.com/someFile.txt.
            Dim request As FtpWebRequest = FtpWebRequest.Create(SrvFile)
            Dim credential As New NetworkCredential(username, pwd)
            request.Credentials = credential
            ' 指令这写了。DELE 是删除
            Select Case Operation
                Case "delF"
                    request.Method = "DELE"
                Case "getS"
                    request.Method = "SIZE"
                Case "renF"
                    If NewName <> "" Then
                        request.Method = "RENAME"
                        request.RenameTo = NewName
                    End If

            End Select

            Dim response As FtpWebResponse = request.GetResponse()
            RespSize = response.ContentLength
            ' Copied for every operation, not only "getS", because the caller's variable is passed
            ' by reference.
            filesize = RespSize
            response.Close()
            Select Case Operation
                Case "delF"
                    SaveSetting(AppTitle, "Default", RegKey, "文件删除成功")
                Case "getS"
                    SaveSetting(AppTitle, "Default", RegKey, RespSize)
                Case "renF"
                    SaveSetting(AppTitle, "Default", RegKey, "文件更名成功")
            End Select
        Catch ex As Exception
            Select Case Operation
                Case "delF"
                    SaveSetting(AppTitle, "Default", RegKey, "文件删除失败")
                Case "getS"
                    SaveSetting(AppTitle, "Default", RegKey, RespSize)
                Case "renF"
                    SaveSetting(AppTitle, "Default", RegKey, "文件更名失败")
            End Select
        End Try
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Field order after splitting on tabs: an unused first field, operation, user, password,
        ' server URL, local file, new name, a Boolean flag, list file path, run mode, and ShowUI.
        ' At least four fields must be present, since the accesses before On Error Resume Next are
        ' not covered by it.
        Dim CmdLine As String = Command()
        Dim MyTemp As String = Environ("Temp")
        ' Replaces the literal C:\Temp in the default output path with the current TEMP directory.
        TextBox2.Text = Replace(TextBox2.Text, "C:\Temp", MyTemp)
        If CmdLine <> "" Then
            Dim ComArr() As String = CmdLine.Split(vbTab)
            Dim SubRegKey As String = ComArr(0)
            Dim Operation As String = ComArr(1)
            FtpUser = ComArr(2)
            FtpPWD = ComArr(3)
            Dim FtpSrv As String
            On Error Resume Next
            FtpSrv = ComArr(4)
            ' For "safedown", the third and fourth fields are the download URL and output file
            ' rather than credentials.
            If Operation = "safedown" Then
                FtpSrv = FtpUser
                LocFile = FtpPWD
                SafeHttpDownFile(FtpSrv, LocFile)
            Else

                On Error Resume Next
                LocFile = ComArr(5)
                Dim NewName As String = ComArr(6)
                ' Missing fields or text that cannot convert raise errors, which On Error Resume
                ' Next skips, so these keep their defaults (False, 0, Nothing).
                Dim IsList As Boolean = ComArr(7)
                Dim SaveListTxt As String = ComArr(8)
                Dim RunMode As Integer = ComArr(9)
                On Error Resume Next
                ShowUI = ComArr(10)
                ' Clears the result, where each operation leaves it, before any operation runs.
                SaveSetting(AppTitle, "Default", RegKey, "")
                Select Case Operation
                    Case "safedown"
                        SafeHttpDownFile(FtpSrv, LocFile)

                    Case "make"
                        DirOperation(FtpUser, FtpPWD, FtpSrv, , "make")

                    Case "del"
                        DirOperation(FtpUser, FtpPWD, FtpSrv, , "del")

                    Case "ren"
                        DirOperation(FtpUser, FtpPWD, FtpSrv, NewName, "ren")

                    Case "up"
                        ' The Boolean field becomes the uploader's ShowUI argument, and RunMode
                        ' becomes its timeout in milliseconds.
                        FtpFileUploader(FtpUser, FtpPWD, FtpSrv, LocFile, IsList, RunMode)


                    Case "down"
                        ' The first call can take the WebClient route depending on RunMode. The
                        ' second passes False, which skips WebClient and uses FtpWebRequest
                        ' directly, unless ShowUI is set.
                        FtpDownloadFile(FtpUser, FtpPWD, FtpSrv, LocFile, RunMode)
                        FtpDownloadFile(FtpUser, FtpPWD, FtpSrv, LocFile, False)

                    Case "list"
                        FtpListFolders(FtpUser, FtpPWD, FtpSrv, , SaveListTxt, IsList)
                    Case Else
                        FtpFileOperation(FtpUser, FtpPWD, FtpSrv, NewName, Operation)
                End Select
            End If
            SafeHttpDownFile(FtpSrv, LocFile)

        Else
            ' With no command line the form only beeps; on both paths the End statement that
            ' follows terminates the application.
            Beep()
        End If
        End
    End Sub
    ''' <summary>
    ''' Setting ServicePointManager's callback is process-wide, so it also governs every later HTTPS
    ''' request in this program. The download uses a 513-byte buffer and writes the progress
    ''' percentage to the registry key after each chunk.
    ''' </summary>
    Private Function SafeHttpDownFile(ByVal Url As String, ByVal OutFile As String)

        Dim buffer(512) As Byte
        Dim Status As String
        Dim data As WebHeaderCollection
        Dim startTime As DateTime = Now
        ServicePointManager.ServerCertificateValidationCallback = AddressOf CheckValidationResult
        Dim HttpWebRequest As HttpWebRequest = WebRequest.Create(Url)
        Dim HttpWebResponse As HttpWebResponse
        ' On Error Resume Next leaves HttpWebResponse as Nothing when GetResponse fails, and that
        ' Nothing is what selects the WebBrowser retry below.
        On Error Resume Next
        HttpWebResponse = HttpWebRequest.GetResponse()
        ' If the first request failed, the WebBrowser loads the URL and waits until it is
        ' complete, then a new request is sent.
        If HttpWebResponse Is Nothing Then
            WB.Navigate(Url)
            ' Pumps messages until the WebBrowser stops being busy and reports Complete, and only
            ' then sends the second request.
            Do
                Application.DoEvents()
            Loop While WB.IsBusy = True Or WB.ReadyState <> WebBrowserReadyState.Complete
            On Error Resume Next
            HttpWebRequest = WebRequest.Create(Url)
            HttpWebResponse = HttpWebRequest.GetResponse()
        End If
        ' No response even then: the download is reported as failed and no file is made.
        If HttpWebResponse Is Nothing Then
            SaveSetting(AppTitle, "Default", RegKey, "文件下载失败")
            Exit Function
        End If

        ' Captures any error number and description left by the failed first attempt.
        Status = Err.Number & " " & Err.Description  '如何快速查找实时接收的内容呢，因为接受比较慢，等法不太好。
        data = HttpWebResponse.Headers
        Dim downsize As Long = CLng(data.Get("Content-Length"))
        Dim strm As System.IO.Stream = HttpWebResponse.GetResponseStream()
        Dim oFileStream As New System.IO.FileStream(OutFile, IO.FileMode.Create)
        Dim read As Long = strm.Read(buffer, 0, buffer.Length)
        Dim seconds As Integer
        Dim downsizecount As Long = 0
        Dim downsizespeed As Long = 0

        While read > 0
            oFileStream.Write(buffer, 0, read)
            ' DateDiff counts whole seconds since startTime, which is reset after each report.
            ' This makes the speed a per-interval figure.
            seconds = CInt(DateDiff(DateInterval.Second, startTime, Now))
            downsizecount += read
            downsizespeed += read
            If seconds >= 1 Then
                ' Example: 2,097,152 bytes in 2 seconds gives 2,097,152 / 2 / 1024 = 1024 k/s.
                Status = "文件大小：" & downsize & vbCrLf & "已经下载：" & downsizecount & vbCrLf & "下载速度：" & CInt(downsizespeed / seconds / 1024) & "k/s" & vbCrLf & "下载百分比：" & Math.Round((downsizecount / downsize) * 100, 2) & " %"
                startTime = Now
                downsizespeed = 0
            End If
            ' Example: 256,500 of 513,000 bytes gives 50.
            Progressbar1.Value = Math.Round((downsizecount / downsize) * 100, 2)
            Application.DoEvents()
            read = strm.Read(buffer, 0, buffer.Length)
            SaveSetting(AppTitle, "Default", RegKey, Progressbar1.Value)
        End While
        Status = "下载完成！"
        oFileStream.Close()
        strm.Close()
    End Function

    ''' <summary>
    ''' The inputs stay disabled for the whole download, because DoEvents inside SafeHttpDownFile
    ''' would otherwise let another click start a second download.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        TextBox1.Enabled = False
        TextBox2.Enabled = False
        Button1.Enabled = False
        SafeHttpDownFile(TextBox1.Text, TextBox2.Text)
        TextBox1.Enabled = True
        TextBox2.Enabled = True
        Button1.Enabled = True
    End Sub
End Class
