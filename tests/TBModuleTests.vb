Imports System.Net
Imports System.Security.Cryptography
Imports Xunit
Imports TBControls = In_DirectShow.TB.Controls.modControls
Imports TBFiles = In_DirectShow.TB.FileSystem.modFileSystem
Imports TBMath = In_DirectShow.TB.Math.modMath
Imports TBString = In_DirectShow.TB.String.modString
Imports TBSystem = In_DirectShow.TB.SystemMain.modSystem
Imports TBWeb = In_DirectShow.TB.Web.modWeb

''' <summary>The public TB helper modules of In_DirectShow.</summary>
Public Class TBModuleTests

    Private Shared Function TempFolder() As String
        ' GetRandomFileName yields a fresh name, so each test writes into its own empty folder.
        Dim d As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(d)
        Return d
    End Function

    <Fact>
    Public Sub Math_RectanglesAndAngles()
        Assert.Equal(New RectangleF(0, 0, 10, 10), TBMath.RectToPositiveRect(10, 10, 0, 0))
        ' The string overload reads text that is no number, here "x", as 0, which gives the same
        ' rectangle as the numeric call.
        Assert.Equal(New RectangleF(0, 0, 10, 10), TBMath.RectToPositiveRect("10", "10", "0", "x"))
        ' FromLTRB(10, 10, 2, 3) has width -8 and height -7; after normalising, the left edge is
        ' 2, the top is 3 and the size is 8x7.
        Assert.Equal(New Rectangle(2, 3, 8, 7), TBMath.RectToPositiveRect(Rectangle.FromLTRB(10, 10, 2, 3)))
        ' From (1,1) to (1,2) the offset is (0,1), giving π/2; to (0,1) it is (-1,0), giving π;
        ' both are compared to six places.
        Assert.Equal(System.Math.PI / 2, TBMath.GetAngle(New PointF(1, 1), New PointF(1, 2)), 6)
        Assert.Equal(System.Math.PI, TBMath.GetAngle(New PointF(1, 1), New PointF(0, 1)), 6)
        ' At 90 degrees and length 10 from (1,1), the result (11,1) shows the whole offset going
        ' along X.
        Dim p As PointF = TBMath.AngleToPoint(90, 10, New PointF(1, 1))
        Assert.Equal(11, p.X, 4)
        Assert.Equal(1, p.Y, 4)
    End Sub

    <Fact>
    Public Sub Math_NumbersAndUnits()
        ' With True, the leading number "12" is read from "12 kg"; a comma counts as the decimal
        ' separator, and text with no digits gives 0.
        Assert.Equal(12, TBMath.myVal("12 kg", True))
        Assert.Equal(1.5, TBMath.myVal("1,5"))
        Assert.Equal(0, TBMath.myVal("abc"))
        ' The expected text is formatted in the current culture to match its decimal separator:
        ' 1536 / 1024 = 1.5 KB, while 1048576 = 1024² shows as a whole "1MB".
        Assert.Equal((1.5).ToString("0.0") & "KB", TBMath.BytesToKbMbGb(1536))
        Assert.Equal("1MB", TBMath.BytesToKbMbGb(1048576))
        Assert.Equal((1.5).ToString("0.0") & "MHz", TBMath.HzToKhzMhz(1500000))
        ' 1,500,000 Hz becomes 1.5 MHz; with False the value stays in Hz.
        Assert.Equal("1500Hz", TBMath.HzToKhzMhz(1500, False))
        ' The reverse conversion reads the unit case-insensitively: "2.4ghz" gives 2.4 × 10⁹.
        Assert.Equal(1500000, TBMath.kHzMhzToHz("1.5MHz"))
        Assert.Equal(2400000000.0F, TBMath.kHzMhzToHz("2.4ghz"))
        ' myTrim bounds a value: 5 against 10 and 3 comes out as 10, and 300 against 0 and 255
        ' comes out as the Byte 255.
        Assert.Equal(10, TBMath.myTrim(5, 10, 3))
        Assert.Equal(CByte(255), TBMath.myTrim(300, CByte(0), CByte(255)))
    End Sub

    <Fact>
    Public Sub Math_BubbleSortKeepsEachEntryWithItsKey()
        Dim ids As Integer() = {1, 2, 3}
        ' The ids are reordered together with their keys: ascending keys 1, 2, 3 belong to ids 2,
        ' 3, 1.
        TBMath.BubbleSort(ids, New Double() {3, 1, 2})
        Assert.Equal({2, 3, 1}, ids)
        ids = {1, 2, 3}
        ' With False the order is descending: c, b, a gives ids 2, 1, 3.
        TBMath.BubbleSort(ids, New String() {"b", "c", "a"}, False)
        Assert.Equal({2, 1, 3}, ids)
        ' A key sorts after its own prefix.
        ids = {1, 2, 3}
        ' "a" < "ab" < "abc", so ids 3, 1, 2.
        TBMath.BubbleSort(ids, New String() {"ab", "abc", "a"})
        Assert.Equal({3, 1, 2}, ids)
    End Sub

    <Fact>
    Public Sub Math_Trapezoid()
        Dim t As New TBMath.MathTrapezoidClass(10, 4, 5, -5)
        ' Bases 10 and 4 differ by 6, which is 3 per side; a side of 5 gives a height of √(25−9) =
        ' 4 and an area of (10+4)/2·4 = 28.
        Assert.Equal(4, t.GetHeight(), 6)
        Assert.Equal(28, t.GetSquare(), 6)
        ' Atan2(4, 3) is 0.927 rad, or 53.13°; exact equality means the methods round to two
        ' places.
        Assert.Equal(0.93, t.GetLeftBaseRadianAngle())
        Assert.Equal(0.93, t.GetRightBaseRadianAngle())
        Assert.Equal(53.13, t.GetLeftBaseDegreeAngle())
        ' The top base overhangs on the left, so the left base angle is obtuse: Atan2(4, -2).
        Dim obtuse As New TBMath.MathTrapezoidClass(10, 4, System.Math.Sqrt(20), System.Math.Sqrt(80))
        ' A side of √20 over a height of 4 runs 2 to the side, and √80 runs 8; 8 − 2 = 6 matches
        ' the base difference, and Atan2(4, −2) = 2.034 rounds to 2.03.
        Assert.Equal(2.03, obtuse.GetLeftBaseRadianAngle())
    End Sub

    <Fact>
    Public Sub FileSystem_SavesLoadsAndHashesFiles()
        Dim d As String = TempFolder()
        Dim f As String = IO.Path.Combine(d, "a", "b", "data.bin")
        ' One call creates both nested folders, a and b.
        Assert.True(TBFiles.CreateDirectories(New IO.DirectoryInfo(IO.Path.GetDirectoryName(f))))

        ' Declaring the data As Object makes the call bind to the Object overload rather than the
        ' String one.
        Dim bytes As Object = New Byte() {1, 2, 3, 4, 5}
        Assert.True(TBFiles.SaveFile(f, bytes))
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, TBFiles.LoadFileAsByteArray(f))
        ' GetMD5Hash returns the 16 digest bytes as a string with one ISO-8859-1 character per
        ' byte, hence a length of 16 for "abc".
        Dim hash As String = Text.Encoding.GetEncoding("iso-8859-1").GetString(MD5.Create().ComputeHash(New Byte() {1, 2, 3, 4, 5}))
        Assert.Equal(hash, TBFiles.GetMD5Hash(New IO.FileInfo(f)))
        Assert.Equal(16, TBFiles.GetMD5Hash("abc").Length)

        Assert.True(TBFiles.SaveFile(f, "Grüße"))
        ' The umlauts survive, so saving and loading text use matching encodings.
        Assert.Equal("Grüße", TBFiles.LoadStringFromFile(f))
        Assert.False(TBFiles.SaveFile("", "x"))
        Assert.False(TBFiles.SaveFile(f, CObj(Nothing)))
        ' After the save of Nothing fails, loading the file gives an empty string.
        Assert.Equal("", TBFiles.LoadStringFromFile(f))

        Dim ints As Object = New Integer() {1, 2, 3}
        Assert.True(TBFiles.SaveFile(f, ints))
        ' Three Integers are written as 4 raw bytes each, giving 12 bytes.
        Assert.Equal(12, New IO.FileInfo(f).Length)
        ' An object that none of the size probes takes is not written, and the caller keeps it.
        Dim list As Object = New List(Of Byte) From {1, 2}
        Assert.False(TBFiles.SaveFile(f, list))
        Assert.IsType(Of List(Of Byte))(list)
        ' A file that another program reads can be loaded too.
        Using reader As New IO.FileStream(f, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            ' The load succeeds while another stream holds the file open with FileShare.Read.
            Assert.Equal(12, TBFiles.LoadFileAsByteArray(f).Length)
        End Using

        ' Smaller data replaces larger data whole.
        Assert.True(TBFiles.SaveFile2(f, CObj(New List(Of String) From {"a long first entry", "and a second"})))
        Dim large As Long = New IO.FileInfo(f).Length
        Assert.True(TBFiles.SaveFile2(f, CObj(New List(Of String) From {"x"})))
        ' The shorter file shows that the old content was cut off, not overwritten only at its
        ' start.
        Assert.True(New IO.FileInfo(f).Length < large)
        ' Saving Nothing through SaveFile2 removes the file.
        Assert.True(TBFiles.SaveFile2(f, Nothing))
        Assert.False(IO.File.Exists(f))
    End Sub

    <Fact>
    Public Sub String_ExtractCapitalizeAndEncode()
        ' The text between the first "(" and the following ")" is empty.
        Assert.Equal("", TBString.ExtractStringFromString("()x)", 0, "(", ")"))
        Assert.Equal("Abc", TBString.FirstLetterUpperCase("abc"))
        Assert.Equal("Hallo 123", TBString.TB_Decode(TBString.TB_Encode("Hallo 123")))
    End Sub

    ' modTB holds the same helpers for clsDx.
    <Fact>
    Public Sub ModTB_SortEncodeAndSave()
        Dim ids As Integer() = {1, 2, 3}
        In_DirectShow.modTB.BubbleSort(ids, New String() {"ab", "abc", "a"})
        Assert.Equal({3, 1, 2}, ids)
        Assert.Equal("Hallo 123", In_DirectShow.modTB.TB_Decode(In_DirectShow.modTB.TB_Encode("Hallo 123")))

        Dim f As String = IO.Path.Combine(TempFolder(), "data.bin")
        Dim bytes As Object = New Byte() {1, 2, 3, 4, 5}
        ' The written bytes are checked directly with File.ReadAllBytes.
        Assert.True(In_DirectShow.modTB.SaveFile(f, bytes))
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, IO.File.ReadAllBytes(f))
        Dim ints As Object = New Integer() {1, 2, 3}
        Assert.True(In_DirectShow.modTB.SaveFile(f, ints))
        Assert.Equal(12, New IO.FileInfo(f).Length)
        Dim list As Object = New List(Of Byte) From {1, 2}
        Assert.False(In_DirectShow.modTB.SaveFile(f, list))
        Assert.IsType(Of List(Of Byte))(list)

        Assert.True(In_DirectShow.modTB.SaveFile2(f, CObj(New List(Of String) From {"a long first entry", "and a second"})))
        Dim large As Long = New IO.FileInfo(f).Length
        Assert.True(In_DirectShow.modTB.SaveFile2(f, CObj(New List(Of String) From {"x"})))
        Assert.True(New IO.FileInfo(f).Length < large)
    End Sub

    <Fact>
    Public Sub FileSystem_FileInUseAndFileNames()
        Dim d As String = TempFolder()
        Dim f As String = IO.Path.Combine(d, "cam.txt")
        ' FileInUse returns True for a file that does not exist yet and while a stream holds it,
        ' and False once the stream is closed.
        Assert.True(TBFiles.FileInUse(f))
        Using s As New IO.FileStream(f, IO.FileMode.Create)
            Assert.True(TBFiles.FileInUse(f))
        End Using
        Assert.False(TBFiles.FileInUse(f))

        ' A separate extension is joined to the name with a dot; a name that already has one is
        ' only combined with the folder.
        Assert.Equal(f, TBFiles.ConvertToFileName("cam", d, "txt"))
        Assert.Equal(IO.Path.Combine(d, "Camera.INI"), TBFiles.ConvertToFileName("Camera.INI", d))
    End Sub

    <Fact>
    Public Sub FileSystem_CreateShortCutFile_WritesTheLinkThroughTheShell()
        Dim f As String = IO.Path.Combine(TempFolder(), "clip.avi")
        IO.File.WriteAllText(f, "")
        Assert.True(TBFiles.CreateShortCutFile(New IO.FileInfo(f), Nothing, TBFiles.ShortCutEnum.SameDirectory))
        Assert.Equal(f, IO.File.ReadAllText(f & ".lnk"))

        Dim desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        ' The desktop folder may not exist on this machine, so it is created before the link is
        ' written there under the given name.
        IO.Directory.CreateDirectory(desktop)
        Assert.True(TBFiles.CreateShortCutFile(New IO.FileInfo(f), "clip", TBFiles.ShortCutEnum.Desktop))
        Assert.Equal(f, IO.File.ReadAllText(IO.Path.Combine(desktop, "clip.lnk")))
        IO.File.Delete(IO.Path.Combine(desktop, "clip.lnk"))

        Assert.False(TBFiles.CreateShortCutFile(Nothing, "clip", TBFiles.ShortCutEnum.Desktop))
    End Sub

    <Fact>
    Public Sub Web_HtmlEncodeAndDecode()
        Dim s As String = "<a href=""x"">Tom & Jerry's</a>"
        ' <, ", & and ' are escaped, while > stays as it is; decoding restores the original.
        Assert.Equal("&lt;a href=&quot;x&quot;>Tom &amp; Jerry&#39;s&lt;/a>", TBWeb.HtmlUrlEncode(s))
        Assert.Equal(s, TBWeb.HtmlUrlDecode(TBWeb.HtmlUrlEncode(s)))
    End Sub

    ' A port on this machine where nothing listens.
    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free port, and stopping the listener releases it again.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    <Fact>
    Public Sub Web_ReadWebSite_FromAListenerOnThisMachine()
        Dim url As String = "http://127.0.0.1:" & FreePort() & "/"
        Using server As New HttpListener()
            server.Prefixes.Add(url)
            server.Start()
            ' The NUL in the body separates text that ReadWebSite drops from bytes that
            ' ReadFileFromWebSite_Old keeps.
            Dim body As Byte() = Text.Encoding.UTF8.GetBytes("Grüße" & vbNullChar & "rest")
            Dim serve As Threading.Tasks.Task = Threading.Tasks.Task.Run(
                Sub()
                    ' The server answers exactly two requests, one for each read below.
                    For i As Integer = 1 To 2
                        Dim ctx As HttpListenerContext = server.GetContext()
                        ctx.Response.OutputStream.Write(body, 0, body.Length)
                        ctx.Response.Close()
                    Next
                End Sub)
            Assert.Equal("Grüße", TBWeb.ReadWebSite(url & "page"))
            Assert.Equal(body, TBWeb.ReadFileFromWebSite_Old(url & "page"))
            ' Waiting lets the server task finish before the listener is disposed.
            serve.Wait(5000)
        End Using

        ' Once the listener is gone nothing answers, so each reader returns its empty result.
        Assert.Equal("", TBWeb.ReadWebSite(url))
        Assert.Null(TBWeb.ReadFileFromWebSite(url))
        Assert.Equal("", TBWeb.ReadFileFromFtp("ftp://127.0.0.1:" & FreePort() & "/x", "user", "pass", Text.Encoding.UTF8))
        Assert.True(IPAddress.TryParse(TBWeb.IpAddress(), Nothing))
    End Sub

    <Fact>
    Public Sub Web_ReadExternalIp_FromTheVendorSiteStandInThroughTheProxy()
        Dim port As Integer = FreePort()
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VendorSite.exe")
        ' VendorSite.exe runs under mono and listens on the free port; the default proxy is then
        ' pointed at it, so ReadExternalIp's request reaches that process.
        Dim site As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """ http://*:" & port & "/") With {.UseShellExecute = False})
        Dim proxy As IWebProxy = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", port)
        Try
            ' This waits up to 10 s for the process to start answering; the result of the wait is
            ' not checked.
            PumpUntil(Function() TBWeb.ReadExternalIp() <> "", 10000)
            Assert.Equal("127.0.0.1", TBWeb.ReadExternalIp())
        Finally
            ' The proxy is restored and the process killed even when the assertion fails, so later
            ' tests are not routed through it.
            WebRequest.DefaultWebProxy = proxy
            site.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Controls_FindCloneAndFade()
        Dim f As New TB_WebCam_Net_Demo1.Form1()
        ' The lookup by name ignores case.
        Assert.Same(f.Button1, TBControls.FindControl(f, "BUTTON1"))
        Assert.Null(TBControls.FindControl(f, "Missing"))

        Dim L As List(Of Control) = Nothing
        Assert.True(TBControls.MyGetControl(f, "button*", L))
        Assert.Equal(4, L.Count)
        L = Nothing
        TBControls.MyGetControl(f, "*box1", L)
        ' "*" matches any run of characters; the names are sorted because the order of the list is
        ' not asserted.
        Assert.Equal({"ComboBox1", "PictureBox1"}, L.Select(Function(c) c.Name).OrderBy(Function(n) n))
        Assert.False(TBControls.MyGetControl(f, "Label1", Nothing))

        Dim copy As Object = Nothing
        Dim original As New List(Of String) From {"a", "b"}
        TBControls.CloneObject(original, copy)
        Assert.Equal(original, copy)
        ' CloneObject fills copy with an equal list that is a separate instance.
        Assert.NotSame(original, copy)

        TBControls.ShowForm(f)
        Assert.Equal(1.0, f.Opacity)
        TBControls.HideForm(f)
        Assert.Equal(0.0, f.Opacity)
        f.Dispose()
    End Sub

    <Fact>
    Public Sub SystemMain_Paths()
        ' AppPath and DocumentPath both end in a backslash; DocumentPath names one folder directly
        ' below My Documents.
        Assert.Equal(IO.Path.GetDirectoryName(Application.ExecutablePath) & "\", TBSystem.AppPath())
        Assert.Matches("^" & Text.RegularExpressions.Regex.Escape(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\") & "[^\\]+\\$", TBSystem.DocumentPath())
    End Sub

End Class
