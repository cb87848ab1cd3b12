Imports Xunit
Imports In_DirectShow
Imports TB_Interface.clsInterfaces

''' <summary>clsDx for other callers, and the rules the program's jobs rest on.</summary>
Public Class ClsDxTests

    Private Shared Function Connected(ByVal Camera As String, Optional ByVal Cameras As String = Nothing) As clsDx
        Environment.SetEnvironmentVariable("DX_CAMERAS", If(Cameras, Camera))
        Dim dx As clsDx = Nothing
        Answering(Sub() dx = New clsDx())
        dx.ConnectToCamera(Camera)
        Return dx
    End Function

    Private Shared Sub WaitFrames(ByVal dx As clsDx, Optional ByVal Count As Integer = 1)
        Dim n As Integer
        ' n is captured by the lambda, so the condition given to PumpUntil sees each increment,
        ' and the Assert fails if Count frames don't arrive while it waits.
        Dim h As VideoInputInterface.ImageArrayIsReadyEventHandler = Sub(id, size, bpp, stride) n += 1
        AddHandler dx.ImageArrayIsReady, h
        Assert.True(PumpUntil(Function() n >= Count))
        ' The handler is removed so that later counts in the same test see only their own handler.
        RemoveHandler dx.ImageArrayIsReady, h
    End Sub

    <Fact>
    Public Sub Play_ReportsItsState_AndTheLastFrame()
        Using dx As clsDx = Connected("Webcam")
            Dim v As VideoInputInterface = dx
            Dim states As New List(Of Boolean)
            AddHandler v.PlayStateHasChanged, Sub(active) states.Add(active)
            v.Play = True
            WaitFrames(dx)

            Assert.Equal(New Size(320, 240), v.ImageSize)
            Assert.Equal(24, v.BitsPerPixel)
            Assert.Equal(960, v.Stride)
            Assert.True(v.ImageByteArray.Length >= 960 * 240)
            Assert.InRange(v.GrabTime, 0, 1000)

            ' The host's exit request stops the grabbing.
            v.ExitActive = True
            ' CreateBitmapArray returns False at once while m_ExitActive is set, so no frame
            ' should arrive in the 300 ms that PumpUntil waits on a condition that is never true.
            Dim n As Integer
            AddHandler dx.ImageArrayIsReady, Sub(id, size, bpp, stride) n += 1
            PumpUntil(Function() False, 300)
            Assert.Equal(0, n)
            v.Play = False
            ' One event each for starting and stopping; setting ExitActive raised none.
            Assert.Equal({True, False}, states)
        End Using
    End Sub

    <Fact>
    Public Sub FrameRateTime_ThrottlesTheGrabs()
        Using dx As clsDx = Connected("Webcam")
            ' At one grab per 500 ms, 1200 ms gives about 2.4 grabs; the range 1 to 3 leaves room
            ' for timing.
            dx.FrameRateTime = 500
            dx.Play = True
            Dim n As Integer
            AddHandler dx.ImageArrayIsReady, Sub(id, size, bpp, stride) n += 1
            PumpUntil(Function() False, 1200)

            Assert.InRange(n, 1, 3)
        End Using
    End Sub

    <Fact>
    Public Sub FrameRateTime_StaysBetween1And5000()
        Using dx As clsDx = Connected("Webcam")
            dx.FrameRateTime = 0
            ' Out-of-range values are clamped: 0 becomes 1 and 10000 becomes 5000.
            Assert.Equal(1, dx.FrameRateTime)
            dx.FrameRateTime = 10000
            Assert.Equal(5000, dx.FrameRateTime)
        End Using
    End Sub

    <Fact>
    Public Sub ShowOptionsDialog_MemoryFlipNo_TurnsTheCurrentImageUpsideDown()
        Using dx As clsDx = Connected("Webcam")
            dx.Play = True
            WaitFrames(dx)
            Dim upright As Bitmap = dx.CurrentImage
            Assert.Equal(New Size(320, 240), upright.Size)
            Assert.True(LightPixels(upright, 0, 119) > 0)
            Assert.Equal(0, LightPixels(upright, 120, 239))

            ' Answering No turns the memory flip off, so the rows are copied bottom-up and the
            ' name moves to about row 240 - 60 = 180, in the bottom half.
            Dim said As List(Of String) = Answering(Sub() dx.ShowOptionsDialog(), Click("No"))
            Assert.Contains("Use memory flip", Assert.Single(said))
            WaitFrames(dx)
            Dim flipped As Bitmap = dx.CurrentImage
            Assert.Equal(0, LightPixels(flipped, 0, 119))
            Assert.True(LightPixels(flipped, 120, 239) > 0)
        End Using
    End Sub

    <Fact>
    Public Sub GetEmptyImage_IsATextPicture()
        Using dx As clsDx = Connected("Webcam")
            Dim b As Bitmap = dx.GetEmptyImage(New Size(320, 240), "NO IMAGE")

            Assert.Equal(New Size(320, 240), b.Size)
            ' The corner shows the background colour 160,15,10, and the light text lies in the
            ' rows around the middle of 240.
            Assert.Equal(Color.FromArgb(160, 15, 10).ToArgb(), b.GetPixel(0, 0).ToArgb())
            Assert.True(LightPixels(b, 100, 139) > 0)
        End Using
    End Sub

    ' Gray pixels in the top rows, where only the watermark draws gray.
    Private Shared Function WatermarkPixels(ByVal b As Bitmap) As Integer
        For y As Integer = 0 To 14
            For x As Integer = 0 To b.Width - 1
                Dim c As Color = b.GetPixel(x, y)
                If c.GetSaturation() < 0.1 AndAlso c.GetBrightness() > 0.2 AndAlso c.GetBrightness() < 0.8 Then WatermarkPixels += 1
            Next
        Next
    End Function

    <Fact>
    Public Sub Frames_CarryTheDemoWatermark_AtTheUnlicensedLevel()
        Using dx As clsDx = Connected("Webcam")
            dx.Dongle = DongleEnum.None
            dx.Play = True
            WaitFrames(dx)

            ' The watermark moves along the top and wraps, so a frame or two may show none of it.
            Assert.True(PumpUntil(Function() WatermarkPixels(dx.CurrentImage) > 0))
        End Using
    End Sub

    <Fact>
    Public Sub Dongle_NormalFallsToDemo_AndAboveNormalAsks()
        Using dx As clsDx = Connected("Webcam")
            dx.Dongle = DongleEnum.None
            Assert.Equal(DongleEnum.None, dx.Dongle)
            ' Setting Normal reads back as Demo; setting Advanced shows one licence prompt, and an
            ' empty answer leaves Demo.
            dx.Dongle = DongleEnum.Normal
            Assert.Equal(DongleEnum.Demo, dx.Dongle)

            Dim said As List(Of String) = Answering(Sub() dx.Dongle = DongleEnum.Advanced, Typing(""))
            Assert.Contains("Enter license number", Assert.Single(said))
            Assert.Equal(DongleEnum.Demo, dx.Dongle)
        End Using
    End Sub

    <Fact>
    Public Sub ResetMarker_ForcesOneRestore_AndStaysWhileItFails()
        Dim marker As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "dx", "reset.ax")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(marker))
        IO.File.WriteAllText(marker, "")
        ' With no settings file, the first connect's restore fails, so the marker must remain.
        IO.File.Delete(ProgramTests.SettingsFile("RESET_CAM"))
        Using dx As clsDx = Connected("Reset Cam")
            Assert.True(IO.File.Exists(marker))

            ' A valid 160x120 file lets the second connect restore it: the frames come at that
            ' size and the marker is deleted.
            IO.File.WriteAllText(ProgramTests.SettingsFile("RESET_CAM"), "160x120")
            dx.ConnectToCamera("Reset Cam")
            dx.Play = True
            WaitFrames(dx)
            Assert.Equal(New Size(160, 120), dx.ImageSize)
            Assert.False(IO.File.Exists(marker))
        End Using
        IO.File.Delete(ProgramTests.SettingsFile("RESET_CAM"))
    End Sub

    <Fact>
    Public Sub DamagedSettingsFile_IsDeleted()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(ProgramTests.SettingsFile("DAMAGED_CAM")))
        IO.File.WriteAllText(ProgramTests.SettingsFile("DAMAGED_CAM"), "damaged")
        Using dx As clsDx = Connected("Damaged Cam")
            dx.Play = True
            WaitFrames(dx)

            Assert.False(IO.File.Exists(ProgramTests.SettingsFile("DAMAGED_CAM")))
            Assert.Equal(New Size(320, 240), dx.ImageSize)
        End Using
    End Sub

    <Fact>
    Public Sub GetPinName_NamesTheCrossbarInputs()
        Using dx As clsDx = Connected("Webcam", "Webcam;TV Card|Composite,S-Video")
            Assert.Equal({"Composite", "S-Video"}, dx.GetPinName("TV Card"))
            Assert.Empty(dx.GetPinName("Webcam"))
        End Using
    End Sub

    <Fact>
    Public Sub AdditionalModulFunction_AnswersItsTwoCommands()
        Using dx As clsDx = Connected("Webcam")
            Dim v As GlobalInterface = dx

            ' The command strings are used exactly as spelled; a list holding both gives True, and
            ' an unknown command gives False.
            Assert.Equal(False, v.AdditionalModulFunction("HasSphereDialog|"))
            Assert.Equal(True, v.AdditionalModulFunction("ShowShereProperties|"))
            Assert.Equal(True, v.AdditionalModulFunction(New List(Of String) From {"HasSphereDialog|", "ShowShereProperties|"}))
            Assert.Equal(False, v.AdditionalModulFunction("Unknown"))
        End Using
    End Sub

End Class
