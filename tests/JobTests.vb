' One test a job of ../shared/JOBS.md, each run as the calling program runs it, then the failure
' texts that each FTP job leaves on a missing path.
Public Class JobTests
    Implements IClassFixture(Of Servers)

    ''' <summary>
    ''' One Servers instance is shared by every test in this class, so server and local files pile
    ''' up across tests; each test uses its own names so none sees another's leftovers.
    ''' </summary>
    Private ReadOnly Srv As Servers

    Public Sub New(ByVal Fixture As Servers)
        Srv = Fixture
    End Sub

    Private Function OnServer(ByVal Name As String) As String
        ' The FTP server's anonymous root is FtpRoot, so this gives the disk path of a server path
        ' and lets tests arrange and check files without going through FTP.
        Return Path.Combine(Srv.FtpRoot, Name)
    End Function

    <Fact>
    Public Sub NoArgumentLeavesTheSettingAlone()
        ' A known value is stored first so that a result left by an earlier test cannot make the
        ' assertion pass.
        SaveSetting("YCMedMain", "Default", "FtpInfo", "before")
        ' Run with no fields starts the program with no argument at all.
        Assert.Equal("before", Srv.Run())
    End Sub

    <Fact>
    Public Sub MakeCreatesTheFolder()
        Assert.Equal("文件夹创建成功", Srv.Job("make", "made"))
        Assert.True(Directory.Exists(OnServer("made")))
    End Sub

    <Fact>
    Public Sub DelRemovesTheFolder()
        Directory.CreateDirectory(OnServer("gone"))
        Assert.Equal("文件夹删除成功", Srv.Job("del", "gone"))
        Assert.False(Directory.Exists(OnServer("gone")))
    End Sub

    <Fact>
    Public Sub RenRenamesTheFolder()
        Directory.CreateDirectory(OnServer("old"))
        Assert.Equal("文件夹更名成功", Srv.Job("ren", "old", "", "renamed"))
        Assert.False(Directory.Exists(OnServer("old")))
        Assert.True(Directory.Exists(OnServer("renamed")))
    End Sub

    <Theory>
    <InlineData("False")>
    <InlineData("True")>
    Public Sub UpPutsTheFileOnTheServer(ByVal ShowUI As String)
        ' Bytes is seeded with its count, so the same 70000 bytes come back on every call.
        Dim Data = Servers.Bytes(70000)
        Dim Source = Path.Combine(Srv.Local, "up.bin")
        File.WriteAllBytes(Source, Data)
        ' The server name carries ShowUI so that the two rows of this theory write different
        ' files.
        Assert.Equal("文件上传成功", Srv.Job("up", "up" & ShowUI & ".bin", Source, "", ShowUI, "", "5000"))
        Assert.Equal(Data, File.ReadAllBytes(OnServer("up" & ShowUI & ".bin")))
        ' The folder "missing" does not exist on the server, so the same upload must now report
        ' failure.
        Assert.Equal("文件上传失败", Srv.Job("up", "missing/up.bin", Source, "", ShowUI, "", "5000"))
    End Sub

    ' Field 9 non-zero tries WebClient first; field 10 True goes through the progress window.
    <Theory>
    <InlineData("1", "False", "文件下载成功")>
    <InlineData("0", "False", "文件下载成功")>
    <InlineData("0", "True", "")>
    Public Sub DownFetchesTheFile(ByVal RunMode As String, ByVal ShowUI As String, ByVal Expected As String)
        Dim Data = Servers.Bytes(40000)
        File.WriteAllBytes(OnServer("down.bin"), Data)
        Dim Target = Path.Combine(Srv.Local, "down" & RunMode & ShowUI & ".bin")
        ' The True row expects an empty result text, yet the file must still arrive in full.
        Assert.Equal(Expected, Srv.Job("down", "down.bin", Target, "", "", "", RunMode, ShowUI))
        Assert.Equal(Data, File.ReadAllBytes(Target))
    End Sub

    <Fact>
    Public Sub ListWritesNamesOrDetails()
        Directory.CreateDirectory(OnServer("listed"))
        File.WriteAllText(OnServer("listed/报告.txt"), "12345")
        Dim Target = Path.Combine(Srv.Local, "list.txt")
        ' Field "False" asks for names only; "True" on the next job asks for detailed lines.
        Assert.Equal("当前Ftp目录列举成功", Srv.Job("list", "listed/", "", "", "False", Target))
        Assert.Equal("报告.txt", File.ReadAllText(Target).Trim())
        Assert.Equal("当前Ftp目录列举成功", Srv.Job("list", "listed/", "", "", "True", Target))
        Dim Detail = File.ReadAllText(Target).Trim()
        Assert.StartsWith("-rw", Detail)
        ' "12345" is 5 bytes, so the detail line must show size 5 and end with the file's name.
        Assert.Matches(" 5 .* 报告\.txt$", Detail)
    End Sub

    <Fact>
    Public Sub DelFRemovesTheFile()
        File.WriteAllText(OnServer("delete.txt"), "x")
        Assert.Equal("文件删除成功", Srv.Job("delF", "delete.txt"))
        Assert.False(File.Exists(OnServer("delete.txt")))
    End Sub

    <Fact>
    Public Sub GetSReturnsTheSize()
        File.WriteAllBytes(OnServer("size.bin"), Servers.Bytes(12345))
        Assert.Equal("12345", Srv.Job("getS", "size.bin"))
    End Sub

    <Fact>
    Public Sub RenFRenamesTheFile()
        File.WriteAllText(OnServer("before.txt"), "x")
        Assert.Equal("文件更名成功", Srv.Job("renF", "before.txt", "", "after.txt"))
        Assert.False(File.Exists(OnServer("before.txt")))
        Assert.True(File.Exists(OnServer("after.txt")))
    End Sub

    <Fact>
    Public Sub SafedownFetchesTheHttpFile()
        Dim Target = Path.Combine(Srv.Local, "safe.bin")
        ' Run is called directly because the address is HTTP; the HTTP server answers every path
        ' with HttpFile, so the name safe.bin is arbitrary.
        Assert.Equal("100", Srv.Run("YCMedMain", "safedown", Srv.HttpUrl & "safe.bin", Target))
        Assert.Equal(Srv.HttpFile, File.ReadAllBytes(Target))
    End Sub

    <Fact>
    Public Sub DownloadButtonFetchesTheHttpFile()
        Dim Target = Path.Combine(Srv.Local, "button.bin")
        Using Window As New YCNetFtpTool.Form1
            Window.TextBox1.Text = Srv.HttpUrl & "button.bin"
            Window.TextBox2.Text = Target
            ' Invoking the protected OnClick raises Click on a form that is never shown.
            GetType(Windows.Forms.Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Window.Button1, {EventArgs.Empty})
        End Using
        ' The file is read as soon as the handler returns, so the download must be finished by
        ' then.
        Assert.Equal(Srv.HttpFile, File.ReadAllBytes(Target))
    End Sub

    <Theory>
    <InlineData("make", "missing/sub", "文件夹创建失败")>
    <InlineData("del", "missing", "文件夹删除失败")>
    <InlineData("ren", "missing", "文件夹更名失败(根目录通常会失败")>
    <InlineData("delF", "missing.txt", "文件删除失败")>
    <InlineData("renF", "missing.txt", "文件更名失败")>
    <InlineData("list", "missing/", "当前Ftp目录列举失败")>
    <InlineData("down", "missing.bin", "文件下载失败")>
    <InlineData("getS", "missing.bin", "0")>
    Public Sub MissingPathLeavesTheFailureText(ByVal Operation As String, ByVal ServerPath As String, ByVal Expected As String)
        Dim Target = Path.Combine(Srv.Local, Operation & ".out")
        ' Every operation gets the same field layout, with Target in two places, so each job finds
        ' whatever field it reads.
        Assert.Equal(Expected, Srv.Job(Operation, ServerPath, Target, "new", "", Target, "1"))
        ' A failed job must not leave a local file, not even a partial download.
        Assert.False(File.Exists(Target))
    End Sub
End Class
