Imports Xunit
Imports TB_WebCam_Net_Demo1
Imports In_DirectShow
Imports TB_Interface.clsInterfaces

''' <summary>The program's jobs, through Form1 and the stand-in cameras, as a user clicks them.</summary>
Public Class ProgramTests

    ' Where clsDx keeps a camera's chosen format.
    Friend Shared Function SettingsFile(ByVal Name As String) As String
        Return IO.Path.Combine(My.Application.Info.DirectoryPath, "dx", Name & "-PIN-1.ax")
    End Function

    Private Shared Function Open(ByVal Cameras As String) As Form1
        ' The camera list goes into DX_CAMERAS before Form1 is built, so the form finds it when it
        ' loads; entries are split by ";" and an entry may carry text after a "|".
        Environment.SetEnvironmentVariable("DX_CAMERAS", Cameras)
        Dim f As New Form1()
        ' Show runs inside Answering so that any modal window opened while the form loads is
        ' answered instead of blocking the test.
        Answering(Sub() f.Show())
        Return f
    End Function

    Private Shared Function VideoIn(ByVal f As Form1) As clsDx
        ' Field returns Object, and the conversion to clsDx on return is implicit.
        Return Field(f, "_VideoIn")
    End Function

    ' Clicks START and waits for the first frame in the picture.
    Private Shared Sub Start(ByVal f As Form1)
        f.Button1.PerformClick()
        ' Frames only reach the picture while messages are pumped, so the test waits through
        ' PumpUntil for up to its default 3000 ms instead of sleeping.
        Assert.True(PumpUntil(Function() f.PictureBox1.Image IsNot Nothing))
    End Sub

    Private Shared Function NextFrame(ByVal f As Form1) As Boolean
        ' NextFrame compares Image references with IsNot, so any newly assigned image counts, even
        ' one with identical pixels; False after 1500 ms means no frame came.
        Dim shown As Image = f.PictureBox1.Image
        Return PumpUntil(Function() f.PictureBox1.Image IsNot shown, 1500)
    End Function

    <Fact>
    Public Sub Start_OpensTheWindow_AndWritesTheDirectShowLibrariesOnce()
        Dim libs As String() = {"quartz.dll", "CapStill.dll", "FSFWrap.dll"}
        For Each l As String In libs
            ' Removing the three libraries makes this the first run, which must write them and say
            ' so.
            IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\" & l)
        Next
        Dim f As New Form1()
        Dim said As List(Of String) = Answering(Sub() f.Show())

        Assert.StartsWith("SELREREX-WebCam_Net Interface DEMO", f.Text)
        Assert.Equal({"START", "STOP", "Format", "Source"}, {f.Button1.Text, f.Button2.Text, f.Button3.Text, f.Button4.Text})
        Assert.Equal(DockStyle.Fill, f.PictureBox1.Dock)
        Assert.IsType(Of clsDx)(VideoIn(f))
        ' Exactly one modal window appears on the first Show, and it is the DirectShow install
        ' notice.
        Assert.Contains("DirectX DirectShow installed", Assert.Single(said))
        Assert.All(libs, Sub(l) Assert.True(IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.System) & "\" & l)))

        Dim again As New Form1()
        ' With the libraries now present, a second form opens no window at all, so the install
        ' step runs only while they are missing.
        Assert.Empty(Answering(Sub() again.Show()))
        again.Close()
        f.Close()
    End Sub

    <Fact>
    Public Sub START_ListsTheCameras_AndStreamsTheFirst()
        Dim f As Form1 = Open("Webcam;TV Card|Composite,S-Video")
        Start(f)

        ' The combo box shows only the part of each entry before the "|".
        Assert.Equal({"Webcam", "TV Card"}, f.ComboBox1.Items.Cast(Of String)())
        ' START connects to index 0, the first camera in the list.
        Assert.Equal("Webcam", Field(VideoIn(f), "m_DeviceName"))
        ' With no saved format, a camera delivers 320x240 frames.
        Assert.Equal(New Size(320, 240), f.PictureBox1.Image.Size)
        Dim first As Image = f.PictureBox1.Image
        Assert.True(NextFrame(f))
        ' The picture that a new frame replaces is released.
        Assert.Throws(Of ArgumentException)(Function() first.Width)
        f.Close()
    End Sub

    <Fact>
    Public Sub START_WithoutCamera_SaysSo_AndLeavesTheInstalledLibraries()
        Dim f As Form1 = Open("")
        Dim quartz As String = Environment.GetFolderPath(Environment.SpecialFolder.System) & "\quartz.dll"
        ' The file is given known content here so the assertion below can tell whether START
        ' without a camera rewrote it.
        IO.File.WriteAllText(quartz, "the system's own")
        Dim said As List(Of String) = Answering(Sub() f.Button1.PerformClick())

        Assert.Contains("No capturing device found!", Assert.Single(said))
        Assert.False(VideoIn(f).Play)
        Assert.Equal("the system's own", IO.File.ReadAllText(quartz))
        f.Close()
    End Sub

    <Fact>
    Public Sub STOP_StopsTheStream_AndDisconnects_UntilTheNextSTART()
        Dim f As Form1 = Open("Webcam")
        Start(f)
        f.Button2.PerformClick()

        Assert.False(VideoIn(f).Play)
        Assert.False(VideoIn(f).IsConnected)
        ' After STOP no frame arrives for the full 1500 ms of NextFrame.
        Assert.False(NextFrame(f))
        f.Button1.PerformClick()
        Assert.True(NextFrame(f))
        f.Close()
    End Sub

    <Fact>
    Public Sub Format_SavesTheChosenFormat_AndRestoresItAtTheNextConnect()
        ' Deleting the saved format first makes the camera start at its 320x240 default.
        IO.File.Delete(SettingsFile("FORMAT_CAM"))
        Dim f As Form1 = Open("Format Cam")
        Start(f)
        Dim said As List(Of String) = Answering(Sub() f.Button3.PerformClick(),
                                                Sub(w)
                                                    ' The format dialog has a single ListBox; choosing
                                                    ' "640x480" there and clicking OK is the only answer
                                                    ' given.
                                                    w.Controls.OfType(Of ListBox).Single().SelectedItem = "640x480"
                                                    Click("OK")(w)
                                                End Sub)

        Assert.Single(said)
        ' The new size appears only with later frames, so the test pumps until it shows.
        Assert.True(PumpUntil(Function() f.PictureBox1.Image.Size = New Size(640, 480)))
        ' The chosen format is stored as its plain text.
        Assert.Equal("640x480", IO.File.ReadAllText(SettingsFile("FORMAT_CAM")))
        f.Button2.PerformClick()
        ' STOP and START reconnect, and the format read back from the file gives 640x480 again.
        f.Button1.PerformClick()
        Assert.True(NextFrame(f))
        Assert.Equal(New Size(640, 480), f.PictureBox1.Image.Size)

        ' Cancel keeps the format.
        Answering(Sub() f.Button3.PerformClick(), Click("Cancel"))
        Assert.True(NextFrame(f))
        Assert.Equal(New Size(640, 480), f.PictureBox1.Image.Size)
        f.Close()
        ' The file is removed again so a later run starts at the default format.
        IO.File.Delete(SettingsFile("FORMAT_CAM"))
    End Sub

    <Fact>
    Public Sub Source_OpensTheDevicePage_OnlyWhenConnected()
        Dim f As Form1 = Open("Webcam")
        ' Before START nothing is connected, so Source opens no window.
        Assert.Empty(Answering(Sub() f.Button4.PerformClick()))
        Start(f)

        Dim said As List(Of String) = Answering(Sub() f.Button4.PerformClick(), Click("OK"))
        ' WindowText joins the title and the control texts with "|", so this prefix means the
        ' page's title is exactly the device name.
        Assert.StartsWith("Webcam|", Assert.Single(said))
        Assert.Contains("Format: 320x240", said(0))
        f.Close()
    End Sub

    <Fact>
    Public Sub CameraList_SwitchesTheStream()
        Dim f As Form1 = Open("Webcam;TV Card|Composite,S-Video")
        Start(f)
        ' Setting SelectedIndex raises the combo's change event right away, which switches the
        ' device without another START.
        f.ComboBox1.SelectedIndex = 1

        Assert.Equal("TV Card", Field(VideoIn(f), "m_DeviceName"))
        Assert.True(VideoIn(f).Play)
        Assert.True(NextFrame(f))
        f.Close()
    End Sub

    <Fact>
    Public Sub Closing_ReleasesTheCapture()
        Dim f As Form1 = Open("Webcam")
        Start(f)
        Dim dx As clsDx = VideoIn(f)
        Dim frames As Integer
        ' The handler counts every frame event raised after Close.
        AddHandler dx.ImageArrayIsReady, Sub(id, size, bpp, stride) frames += 1
        f.Close()

        Assert.False(dx.IsConnected)
        ' Done never returns True, so this simply pumps messages for 300 ms, giving any late frame
        ' event time to arrive.
        PumpUntil(Function() False, 300)
        Assert.Equal(0, frames)
    End Sub

End Class
