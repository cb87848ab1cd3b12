Imports System.Drawing.Imaging
Imports System.Runtime.CompilerServices
Imports Xunit
Imports TB_Interface
Imports TB_Interface.clsInterfaces
Imports TB_Interface.Functions.modFunctions
Imports TB_Interface.Imaging.modImaging

''' <summary>TB_Interface: frmMessageBox, the imaging helpers and the licence prompt.</summary>
Public Class InterfaceTests

    <Fact>
    Public Sub MessageBox_ShowMessage_CountsDownOnOK_AndHides()
        Dim m As New frmMessageBox()
        ' A timeout of 2 counts down on the OK button, showing "OK (2s)" and then "OK (1s)", and
        ' hides the box after about 2 s; the range 1500 to 4500 ms leaves room for timing.
        m.ShowMessage("Hello", 2)
        Assert.True(m.Visible)
        Assert.Equal("Hello", m.Message)

        Dim ok As Control = m.Controls("btnOK")
        Dim texts As New List(Of String)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Each pump records any new button text, so every countdown step shown is captured.
        Assert.True(PumpUntil(Function()
                                  If Not texts.Contains(ok.Text) Then texts.Add(ok.Text)
                                  Return Not m.Visible
                              End Function, 5000))
        Assert.InRange(sw.ElapsedMilliseconds, 1500, 4500)
        Assert.Contains("OK (2s)", texts)
        Assert.Contains("OK (1s)", texts)

        ' A message without auto-hide ends the countdown of the one before.
        m.ShowMessage("Hello", 1)
        ' This waits until the 1 s countdown has started before the second message replaces it.
        PumpUntil(Function() ok.Text <> "OK")
        m.ShowMessage("Stay", 0)
        ' The box must stay visible for the full 2500 ms, and the button text goes back to plain
        ' "OK".
        Assert.False(PumpUntil(Function() Not m.Visible, 2500))
        Assert.Equal("OK", ok.Text)
        m.Dispose()
    End Sub

    <Fact>
    Public Sub MessageBox_ShowPicture_FromAnImageOrAFile()
        Dim m As New frmMessageBox()
        m.ShowMessage("Picture", 0)
        Dim pic As PictureBox = m.Controls("pic")
        Dim img As New Bitmap(40, 30)
        m.ShowPicture(img)
        Assert.Same(img, pic.Image)
        ' With a 30 px picture the box is 210 high, and with the 50 px one 230, so the height is
        ' 180 plus the picture's height in both cases.
        Assert.Equal(210, m.Height)

        m.ShowPicture(IO.Path.Combine(IO.Path.GetTempPath(), "missing.png"))
        ' A missing file leaves the previous picture in place.
        Assert.Same(img, pic.Image)

        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".png")
        Using b As New Bitmap(20, 50)
            b.Save(file, ImageFormat.Png)
        End Using
        m.ShowPicture(file)
        Assert.Equal(New Size(20, 50), pic.Image.Size)
        Assert.Equal(230, m.Height)
        m.Dispose()
    End Sub

    <Fact>
    Public Sub MessageBox_HidesInsteadOfClosing_WhileExitAktiv()
        Dim m As New frmMessageBox With {.ExitAktiv = True}
        m.ShowMessage("Stay", 0)
        ' While ExitAktiv is set, Close only hides the box, so it can be shown again; once
        ' cleared, Close disposes it.
        m.Close()
        Assert.False(m.IsDisposed)
        Assert.False(m.Visible)

        m.ExitAktiv = False
        m.Show()
        m.Close()
        Assert.True(m.IsDisposed)
    End Sub

    <Theory>
    <InlineData(PixelFormat.Format24bppRgb)>
    <InlineData(PixelFormat.Format32bppArgb)>
    Public Sub Imaging_ArrayAndBitmap_KeepThePixels(ByVal Format As PixelFormat)
        ' A width of 5 gives 24-bit rows of 15 bytes padded to 16, so the round trip also covers
        ' stride padding.
        Dim b As New Bitmap(5, 3, Format)
        b.SetPixel(0, 0, Color.Red)
        b.SetPixel(2, 1, Color.FromArgb(255, 10, 20, 30))
        b.SetPixel(4, 2, Color.Blue)

        Dim back As Bitmap = ArrayToBitmapData(BitmapDataToArray(b), b.Size, Format)
        For y As Integer = 0 To 2
            For x As Integer = 0 To 4
                Assert.Equal(b.GetPixel(x, y), back.GetPixel(x, y))
            Next
        Next
    End Sub

    ' A frame and the bitmap that shares it, kept in fields as the grabber keeps its buffer.
    Private m_Frame As Byte()
    Private m_Shared As Bitmap

    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Sub ShareFrame()
        ' 64 bytes hold 4 × 4 pixels of 4 bytes, stride 16. Each pixel is B=0, G=0, R=200, A=255,
        ' which reads back as ARGB 255,200,0,0.
        m_Frame = New Byte(63) {}
        For i As Integer = 0 To 63 Step 4
            m_Frame(i + 2) = 200
            m_Frame(i + 3) = 255
        Next
        m_Shared = ArrayToBitmapData(m_Frame, New Size(4, 4), PixelFormat.Format32bppArgb, 16, False)
    End Sub

    ' A collection moves young objects; the allocations after it reuse their old place.
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub CollectAndAllocate()
        GC.Collect(0)
        For k As Integer = 1 To 100000
            Enumerable.Repeat(CByte(77), 64).ToArray()
        Next
    End Sub

    <Fact>
    Public Sub Imaging_SharedBitmap_KeepsItsPixelsWhileTheCollectorRuns()
        For round As Integer = 1 To 20
            ShareFrame()
            CollectAndAllocate()
            ' In every round, pixel (3,3) must still hold what ShareFrame wrote, not the 77s of
            ' the later arrays.
            Assert.Equal(Color.FromArgb(255, 200, 0, 0).ToArgb(), m_Shared.GetPixel(3, 3).ToArgb())
        Next
    End Sub

    <Fact>
    Public Sub Imaging_PixelFormatHelpers()
        ' 10 px × 3 = 30 bytes, rounded up to 32; 8 × 3 = 24 needs no padding; 5 px × 4 = 20.
        Assert.Equal(32, GetScanline(New Size(10, 1), PixelFormat.Format24bppRgb))
        Assert.Equal(24, GetScanline(New Size(8, 1), PixelFormat.Format24bppRgb))
        Assert.Equal(20, GetScanline(New Size(5, 1), PixelFormat.Format32bppRgb))
        Assert.Equal(1, BytesInPixelFormat(PixelFormat.Format8bppIndexed))
        Assert.Equal(PixelFormat.Format24bppRgb, PixelFormatInBytes(3))
        Assert.Equal(PixelFormat.Format32bppArgb, PixelFormatInBytes(4))

        Dim b As New Bitmap(4, 4, PixelFormat.Format24bppRgb)
        b.SetPixel(1, 1, Color.Lime)
        Dim same As Bitmap = b
        ' The same format keeps the very same object. A Bitmap's format can't change in place, so
        ' the new format arrives as a replaced b that keeps the pixel colours.
        BitmapToNewPixelFormat(b, PixelFormat.Format24bppRgb)
        Assert.Same(same, b)
        BitmapToNewPixelFormat(b, PixelFormat.Format32bppArgb)
        Assert.Equal(PixelFormat.Format32bppArgb, b.PixelFormat)
        Assert.Equal(Color.Lime.ToArgb(), b.GetPixel(1, 1).ToArgb())
    End Sub

    <Fact>
    Public Sub Imaging_CreateReScaledImage_DrawsIntoTheTopLeft()
        Dim src As New Bitmap(200, 100)
        Using g As Graphics = Graphics.FromImage(src)
            g.Clear(Color.Red)
        End Using
        ' At 50 % the 200x100 red image fills only the top-left 100x50 of a canvas of the same
        ' size; (150,75) stays transparent.
        Dim half As Bitmap = CreateReScaledImage(src, 50)

        Assert.Equal(src.Size, half.Size)
        Assert.Equal(Color.Red.ToArgb(), half.GetPixel(50, 25).ToArgb())
        Assert.Equal(0, half.GetPixel(150, 75).A)
        ' Even 100 % returns a new bitmap, and Nothing gives Nothing.
        Assert.NotSame(src, CreateReScaledImage(src, 100))
        Assert.Null(CreateReScaledImage(Nothing, 50))
    End Sub

    <Fact>
    Public Sub Imaging_PngBytes_AndBack()
        Dim src As New Bitmap(6, 4)
        src.SetPixel(5, 3, Color.Blue)
        Dim bytes As Byte() = BitmapToArray(src, ImageFormat.Png)

        ' The first four bytes are the PNG file signature.
        Assert.Equal({&H89, &H50, &H4E, &H47}, bytes.Take(4).Select(Function(x) CInt(x)))
        Dim back As Bitmap = ArrayToBitmap(bytes)
        Assert.Equal(src.Size, back.Size)
        Assert.Equal(Color.Blue.ToArgb(), back.GetPixel(5, 3).ToArgb())
        Assert.Null(BitmapToArray(Nothing, ImageFormat.Png))
    End Sub

    <Fact>
    Public Sub DongleRequest_EmptyAnswerGivesNone_WrongKeyGivesDemo()
        Dim level As DongleEnum = DongleEnum.Advanced
        ' An empty answer gives None.
        Dim said As List(Of String) = Answering(Sub() level = DongleRequest("Plugin"), Typing(""))
        Assert.Equal(DongleEnum.None, level)
        Assert.Contains("Enter license number for 'Plugin'", Assert.Single(said))

        ' A key that is not accepted gives Demo, after a second message that reports the level and
        ' is closed with OK.
        said = Answering(Sub() level = DongleRequest("Plugin"), Typing("0000-0000"), Click("OK"))
        Assert.Equal(DongleEnum.Demo, level)
        Assert.Equal(2, said.Count)
        Assert.Contains("Value set to: Demo", said(1))
    End Sub

End Class
