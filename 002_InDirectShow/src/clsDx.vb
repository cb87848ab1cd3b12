' Captures video frames from a DirectShow capture device and hands them to the host as a raw pixel
' buffer through VideoInputInterface. ConnectToCamera builds a filter graph that routes the chosen
' device's output pin into a sample grabber, applying any saved stream format first. While Play is
' True, a timer calls CreateBitmapArray on each tick and raises ImageArrayIsReady whenever a new
' frame arrives. The byte buffer and the cached bitmap are shared state, and one lock object
' guards both for CurrentImage, ImageByteArray and GetBitmap. The constructor writes and registers
' the needed COM libraries in the system folder when they are absent.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Environment
Imports System.Runtime.InteropServices
Imports QuartzTypeLib

Imports TB_Interface.clsInterfaces
Imports TB_Interface.Functions.modFunctions
Imports TB_Interface.Imaging.modImaging

<System.Runtime.InteropServices.ComVisible(False)> Partial Public Class clsDx
    Implements VideoInputInterface, GlobalInterface, MouseKeyOutInterface
    Implements IDisposable


#Region "Perfomance FPS"
    Private OldFpsTime As Date
    Private LocalFpsCounter As Integer
    Private LocalFpsCamCounter As Integer
    Private m_CamFps As Single
    Private m_Fps As Single
#End Region

    ''' <summary>
    ''' Drives frame grabbing through its Tick handler. It is enabled only while m_Play is True (see
    ''' RefreshPreviewRate), and the FrameRateTime setter sets its interval.
    ''' </summary>
    Private WithEvents TimerGrab As New Timer

    Private m_LinkId As Integer
    Private m_Play As Boolean

    Private m_CurrentImage As Bitmap
    ''' <summary>
    ''' Guards m_ImageBufferArray and m_CurrentImage, so a reader never sees a buffer while
    ''' GetBitmap is resizing or filling it.
    ''' </summary>
    Private ImageSyncLockCurrentImage As New Object


    Private m_VideoSize As Size
    Private m_DeviceName As String
    ''' <summary>
    ''' -1 means no crossbar input has been connected. DisconnectFromCamera resets it to -1, and
    ''' ConnectToCamera stores the index only once a pin connection succeeds.
    ''' </summary>
    Private m_PinInputIndex As Integer = -1

    ''' <summary>
    ''' Raw frame pixels shared with the host. GetBitmap reallocates it only when the frame's byte
    ''' count changes, so in every other case it refills the same array in place.
    ''' </summary>
    Private m_ImageBufferArray As Byte()

    ''' <summary>
    ''' Minimum milliseconds between grabs, kept between 1 and 5000 by the property setter. A value
    ''' of 1 lets every timer tick grab a frame.
    ''' </summary>
    Private m_FrameRateTime As Integer
    ''' <summary>
    ''' Time of the last grab. TimerGrab_Tick pushes it five seconds into the future after a tick
    ''' that gives no new frame, which pauses grabbing.
    ''' </summary>
    Private OldGrabTime As Date
    Private m_GrabTime As Integer

    Private m_HasSphereDialog As Boolean
    Private fSphereCam As frmSphereCam
    Private m_ImageIdentifier As Integer
    Private m_BitsPerPixel As Integer

    Private m_ImageSize As Size

    Private m_ClassKeyName As String = "DX"
    Private m_ClassDescription As String = "Uses DirectShow from DirectX to capture from device"
    Private m_ClassAboutInfo As String = "ALTAZO GmbH"
    Private m_ClassOrdnerNumber As Integer

    ''' <summary>
    ''' Queried on every timer tick to decide whether the demo caption is drawn onto the frame.
    ''' </summary>
    Private cDongle As New clsDongle()

    ''' <summary>
    ''' Set only by ShowOptionsDialog; it defaults to True.
    ''' </summary>
    Private m_FlipMemory As Boolean = True
    Private m_Stride As Integer

    ''' <summary>
    ''' ThreadStatic, so each thread keeps its own copy. It stops TimerGrab_Tick from starting a
    ''' second grab on the same thread while one is still running.
    ''' </summary>
    <ThreadStatic()> Private TimeImageIsActiveFlag As Boolean

#Region "API"
    Private Declare Function VarPtrArray Lib "msvbvm50.dll" Alias "VarPtr" (ByVal Ptr As Array) As Integer

    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal Destination As Integer, ByVal Source As Integer, ByVal Length As Integer)

    <Serializable()> Private Structure SAFEARRAYBOUND
        Dim cElements As Integer
        Dim lLbound As Integer
    End Structure
    <Serializable()> Private Structure SAFEARRAY2D
        Dim cDims As Integer
        Dim fFeatures As Integer
        Dim cbElements As Integer
        Dim cLocks As Integer
        Dim pvData As Integer
        Dim Bound_1 As SAFEARRAYBOUND
        Dim Bound_2 As SAFEARRAYBOUND
    End Structure
#End Region

    Public Event ImageArrayIsReady(ByVal ImageIdentifier As Integer, ByVal ImageSize As System.Drawing.Size, ByVal BitsPerPixel As Integer, ByVal Stride As Integer) Implements VideoInputInterface.ImageArrayIsReady
    Public Event PlayStateHasChanged(ByVal NewPlayState As Boolean) Implements VideoInputInterface.PlayStateHasChanged
    Public Event SendCommand(ByVal Sender As Object, ByVal Cmd As String, ByRef Value As Object) Implements GlobalInterface.SendCommand
    Public Event KeyboardKeyDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements MouseKeyOutInterface.KeyboardKeyDownEvent
    Public Event KeyboardKeyPressEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Implements MouseKeyOutInterface.KeyboardKeyPressEvent
    Public Event KeyboardKeyUpEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Implements MouseKeyOutInterface.KeyboardKeyUpEvent
    Public Event MouseDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Implements MouseKeyOutInterface.MouseDownEvent
    Public Event MouseMoveEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Implements MouseKeyOutInterface.MouseMoveEvent
    Public Event MouseUpEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Implements MouseKeyOutInterface.MouseUpEvent

    Public ReadOnly Property ClassIcon48x48 As Bitmap Implements VideoInputInterface.ClassIcon48x48
        Get
            Return My.Resources.DirectX_Logo
        End Get
    End Property

    Public Property ImageSize As Size Implements VideoInputInterface.ImageSize
        Get
            Return m_ImageSize
        End Get
        Set(value As Size)
            m_ImageSize = value
        End Set
    End Property

    Public Property BitsPerPixel As Integer Implements VideoInputInterface.BitsPerPixel
        Get
            Return m_BitsPerPixel
        End Get
        Set(value As Integer)
            m_BitsPerPixel = value
        End Set
    End Property

    Public Property FrameRateTime As Integer Implements VideoInputInterface.FrameRateTime
        Get
            Return Math.Abs(m_FrameRateTime)
        End Get
        Set(ByVal value As Integer)
            ' The stored value is clamped to 1..5000. For example, 0 becomes 1 and 8000 becomes
            ' 5000.
            Dim v As Integer = value
            If v < 1 Then v = 1
            If v > 5000 Then v = 5000

            m_FrameRateTime = v

            ' The timer polls at half the requested period, with a floor of 33 ms. A value of 100
            ' gives a 50 ms interval, while 40 gives 20, which is raised to 33. The unclamped
            ' value is halved, so 8000 gives 4000.
            v = value / 2
            If v < 33 Then v = 33
            TimerGrab.Interval = v
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the live array itself, not a copy. Later grabs can overwrite its contents
    ''' while the caller still holds it.
    ''' </summary>
    Public Property ImageByteArray As Byte() Implements VideoInputInterface.ImageByteArray
        Get
            SyncLock ImageSyncLockCurrentImage
                Return m_ImageBufferArray
            End SyncLock
        End Get
        Set(ByVal value As Byte())
            SyncLock ImageSyncLockCurrentImage
                m_ImageBufferArray = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Draws Text in white 16-pixel Arial, centred on a dark red bitmap of the given size, for use
    ''' when no frame exists yet.
    ''' </summary>
    Public Function GetEmptyImage(ByVal ImageSize As Size, ByVal Text As String) As Bitmap
        Dim b As New Bitmap(ImageSize.Width, ImageSize.Height)
        Dim s As String
        Dim f As Font
        Dim spos As Integer
        Dim isize As Integer

        s = Text
        f = New Font("Arial", 16, FontStyle.Regular, GraphicsUnit.Pixel)
        Using g As Graphics = Graphics.FromImage(b)
            g.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
            g.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            g.Clear(Color.FromArgb(160, 15, 10))
            ' Centring example: on a 320x240 image, text measuring 100x18 pixels starts at x=110
            ' and y=111. If the text is wider than the image, the start position goes negative.
            isize = g.MeasureString(s, f).Width
            spos = g.MeasureString(s, f).Height

            ' Punkt berechnen
            isize = (ImageSize.Width - isize) / 2
            spos = (ImageSize.Height - spos) / 2

            g.DrawString(s, f, New SolidBrush(Color.White), isize, spos)
        End Using

        'Return the image
        GetEmptyImage = b
    End Function


    Public Property CurrentImage As Bitmap
        Get
            SyncLock ImageSyncLockCurrentImage
                ' Each call rebuilds the bitmap from the shared buffer as 24bpp, using the last
                ' stored ImageSize. Before the first frame the placeholder is returned.
                If m_CurrentImage Is Nothing Then m_CurrentImage = GetEmptyImage(New Size(320, 240), "NO IMAGE")
                If m_ImageBufferArray IsNot Nothing Then m_CurrentImage = ArrayToImage(m_ImageBufferArray, m_ImageSize, Imaging.PixelFormat.Format24bppRgb)
                Return m_CurrentImage
            End SyncLock
        End Get
        Set(ByVal value As Bitmap)
            SyncLock ImageSyncLockCurrentImage
                ' Stores a clone, so the caller keeps ownership of the bitmap it passed in. A
                ' Nothing value throws a NullReferenceException here.
                m_CurrentImage = value.Clone()
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Appends device names from the category held in m_StringCategory to L, creating L when it is
    ''' Nothing. Entries already in L are kept.
    ''' </summary>
    Public Sub GetCameras(ByRef L As List(Of String)) Implements VideoInputInterface.GetCameras
        ' Liefert die Geräte, die einen entsprechendes Livebild erzeugen

        On Error GoTo L0

        If L Is Nothing Then L = New List(Of String)
        Dim L1 As Integer = L.Count

        Dim i As FSFWRAPLib.IVBCollection
        Dim fc As New FSFWRAPLib.FilterCatEnumerator
        Dim f As FSFWRAPLib.IFilterClass
        Dim foundDevices As Boolean

        foundDevices = False

        ' Runs at most two passes. If the first pass finds nothing, missing libraries are written
        ' and registered once; installed ones are left as they are. foundDevices is then forced
        ' True, so the second pass exits whether or not it finds devices.
        Do
            fc = New FSFWRAPLib.FilterCatEnumerator
            ' The FilterCatEnumerator is rebuilt on each pass, so libraries registered by
            ' CheckDlls during the first pass can be found on the second.
            i = fc.Category(m_StringCategory)

            ' get the DirectShow video input devices (webcams)
            For Each f In i
                L.Add(f.Name)
                foundDevices = True
            Next

            If foundDevices Then
                Exit Do
            Else
                foundDevices = True
                CheckDlls(False)
            End If
        Loop

' Any runtime error jumps here. The method then returns with whatever names were added before the
' error.
L0:
    End Sub

    ''' <summary>
    ''' Runs under On Error Resume Next, so each release step is tried even if an earlier one fails.
    ''' It always returns 0.
    ''' </summary>
    Public Function DisconnectFromCamera() As Integer Implements VideoInputInterface.DisconnectFromCamera
        On Error Resume Next

        ' Setting Play to False first disables TimerGrab, so no tick can try to grab from a graph
        ' that is being torn down.
        Play = False

        ' release
        If Not m_DxFilGraphManager Is Nothing Then m_DxFilGraphManager.Stop()

        ' The graph is stopped before the pins are disconnected, because the pins are released
        ' while no data is flowing.
        If Not m_DxPinIn Is Nothing Then m_DxPinIn.Disconnect()
        If Not m_DxPinOut Is Nothing Then m_DxPinOut.Disconnect()

        m_DxPinIn = Nothing
        m_DxPinOut = Nothing
        m_PinPropInfo = Nothing
        m_DxFilGraphManager = Nothing
        m_DxCapStill = Nothing

        m_DeviceName = Nothing
        ' m_DxFilterInfo is not cleared here, so ShowInputDialog can still find a filter after a
        ' disconnect.
        m_PinInputIndex = -1


        ' ExitAktiv is set before Close, so the form's own close handling can tell this close
        ' apart from a user close.
        If Not fSphereCam Is Nothing Then
            fSphereCam.ExitAktiv = True
            fSphereCam.Close()
            fSphereCam = Nothing
        End If
        m_HasSphereDialog = False


        ' Send disconnected OK.
        DisconnectFromCamera = 0
    End Function

#Region "Properties"
    ''' <summary>
    ''' The only check is whether a graph manager exists. GetPinName also creates one, so calling it
    ''' makes this property report True.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean Implements VideoInputInterface.IsConnected
        Get
            If m_DxFilGraphManager Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ' Starts stop video streaming.

    Public Property Play() As Boolean Implements VideoInputInterface.Play
        Get
            Return m_Play
        End Get
        Set(ByVal Value As Boolean)
            ' Exit if we've already setup this value
            If m_Play = Value Then Return

            'Start the video clips
            If Value Then
                m_Play = True
                ' Setting Play to True clears the grab guard, but only for the calling thread,
                ' since the flag is ThreadStatic.
                TimeImageIsActiveFlag = False
            End If

            'Stop the camera output
            If Not Value Then
                m_Play = False
            End If
            ' Applies the new state to the timer first, then raises the event. A value equal to
            ' the current state returns earlier, and no event is raised.
            RefreshPreviewRate()
            RaiseEvent PlayStateHasChanged(m_Play)
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Reconnects using the last connected crossbar input index, which is -1 after
    ''' DisconnectFromCamera.
    ''' </summary>
    Public Function ConnectToCamera(ByVal CameraName As String) As String Implements VideoInputInterface.ConnectToCamera
        Return ConnectToCamera(CameraName, m_PinInputIndex, OptionEnum.None)
    End Function
    ''' <summary>
    ''' Lists the crossbar input names of the registered filter whose name matches DeviceName. Any
    ''' crossbar error is swallowed, giving an empty or partial list.
    ''' </summary>
    Public Function GetPinName(ByVal DeviceName As String) As List(Of String)

        GetPinName = New List(Of String)

        Dim definf As New Object
        Dim fopt As New Object

        Dim camCol As QuartzTypeLib.IAMCollection

        ' Replaces the current graph manager field with a new one.
        m_DxFilGraphManager = New QuartzTypeLib.FilgraphManagerClass

        Dim j As Integer
        camCol = m_DxFilGraphManager.RegFilterCollection
        For j = 0 To camCol.Count - 1
            camCol.Item(j, definf)

            m_DxFilterRegInfo = definf
            If m_DxFilterRegInfo.Name = DeviceName Then
                m_DxFilterRegInfo.Filter(fopt)
                m_DxFilterInfo = fopt
                Exit For
            End If
        Next j
        Dim xcb As New FSFWRAPLib.CrossbarInfo
        Try
            ' If no registered filter matched, m_DxFilterInfo still holds the filter from any
            ' earlier connection, and that filter's inputs are listed.
            If Not m_DxFilterInfo Is Nothing Then
                xcb.SetFilter(m_DxFilterInfo)

                Dim pinname As String
                Dim i As Integer
                For i = 0 To xcb.Inputs - 1
                    pinname = xcb.Name(1, i)
                    GetPinName.Add(pinname)
                Next
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Stopping disables the timer. Starting reassigns FrameRateTime to itself, which re-clamps the
    ''' value and recomputes the interval. The initial 0, for example, becomes 1 with a 33 ms
    ''' interval.
    ''' </summary>
    Private Sub RefreshPreviewRate()

        If Not m_Play Then
            TimerGrab.Enabled = False
            Exit Sub
        End If

        FrameRateTime = m_FrameRateTime
        TimerGrab.Enabled = True
    End Sub


    ''' <summary>
    ''' Returns Nothing when exit is active, when not playing, or when the grabber fails or yields
    ''' no DIB. Otherwise it copies the DIB into m_ImageBufferArray and returns it as a 24bpp
    ''' bitmap.
    ''' </summary>
    Private Function GetBitmap() As Bitmap
        If m_ExitActive Then
            Return Nothing
        End If

        If Not m_Play Then
            Return Nothing
        End If

        Dim hDibBuf As CAPSTILLLib.IBitmapAccess = Nothing
        Dim u As Integer
        ' The buffer is resized and filled while holding the lock, so CurrentImage never reads a
        ' half-copied frame.
        SyncLock ImageSyncLockCurrentImage
            Try
                hDibBuf = m_DxCapStill.CapToMem
            Catch ex As Exception
                Return Nothing
            End Try

            If hDibBuf Is Nothing Then
                Return Nothing
            End If

            ' Prepare our receptacle
            u = hDibBuf.Stride * hDibBuf.Height

            ' Copy it over
            If m_ImageBufferArray Is Nothing OrElse m_ImageBufferArray.Length <> u Then
                ' The size is Stride times Height. A 320x240 DIB with a 960-byte stride needs
                ' 230,400 bytes, so the array is reused for as long as that product stays the
                ' same.
                ReDim m_ImageBufferArray(0 To u - 1)
            End If

            Dim ptrBits = New IntPtr(hDibBuf.Bits)

            ' Copies the whole buffer length from the DIB's pixel pointer. This relies on the DIB
            ' holding at least Stride*Height bytes.
            Marshal.Copy(ptrBits, m_ImageBufferArray, 0, m_ImageBufferArray.Length)

            Return ArrayToImage(m_ImageBufferArray, New Size(hDibBuf.Width, hDibBuf.Height), Imaging.PixelFormat.Format24bppRgb)
        End SyncLock
    End Function

    ''' <summary>
    ''' Exchanges two references in place. The Class constraint limits it to reference types.
    ''' </summary>
    Public Sub Swap(Of T As Class)(ByRef a As T, ByRef b As T)
        Dim z As T
        z = a
        a = b
        b = z
    End Sub


    ''' <summary>
    ''' Copies Height rows of Width*bytes-per-pixel bytes. For 320x240 at 24bpp that is 230,400
    ''' bytes. A shorter source leaves the bitmap blank, and a Nothing source returns Nothing.
    ''' </summary>
    Private Function ArrayToImage(ByVal ArrSrc As Byte(), ByVal ImageSize As Size, ByVal PixelFormat As Imaging.PixelFormat) As Bitmap
        Dim BytesInPixel As Integer
        Dim pbmd As Imaging.BitmapData
        Dim Length As Integer
        Dim RetBmp As Bitmap = Nothing

        If ArrSrc Is Nothing Then Return RetBmp

        RetBmp = New Bitmap(ImageSize.Width, ImageSize.Height, PixelFormat)

        ' Only 32bpp RGB is treated as 4 bytes per pixel. Every other format, including 32bpp
        ' ARGB, is copied as 3 bytes per pixel.
        Select Case PixelFormat
            Case Imaging.PixelFormat.Format24bppRgb
                BytesInPixel = 3
            Case Imaging.PixelFormat.Format32bppRgb
                BytesInPixel = 4
            Case Else
                BytesInPixel = 3
        End Select

        ' The lock rectangle covers the whole bitmap, and pbmd.Stride is the bitmap's own row
        ' pitch. That pitch can differ from SrcStride.
        pbmd = RetBmp.LockBits(New Rectangle(0, 0, ImageSize.Width, ImageSize.Height), Imaging.ImageLockMode.WriteOnly, PixelFormat)

        ' Rows of the source are padded to four bytes, as a DIB's are, and go one by one to the
        ' bitmap's own stride.
        Dim RowLength As Integer = ImageSize.Width * BytesInPixel
        Dim SrcStride As Integer = GetScanline(ImageSize, PixelFormat)
        Length = ImageSize.Height * SrcStride

        ' When the source is too short, no row is copied, so the bitmap returned is left unfilled.
        If ArrSrc.Length >= Length Then
            For y As Integer = 0 To ImageSize.Height - 1
                Marshal.Copy(ArrSrc, y * SrcStride, pbmd.Scan0 + y * pbmd.Stride, RowLength)
            Next
        End If

        ' Unlocking must happen before the bitmap is returned, or GDI+ would refuse to use it.
        RetBmp.UnlockBits(pbmd)

        Return RetBmp
    End Function

#Region "Settings"
    ''' <summary>
    ''' Grabber wrapped around the registered SampleGrabber filter. GetBitmap pulls frames from it
    ''' with CapToMem.
    ''' </summary>
    Private m_DxCapStill As CAPSTILLLib.VBGrabber


    'Filter Device and crossbar
    Private m_StringCategory As String
    ''' <summary>
    ''' Capture device filter. ConnectToCamera sets it twice: first from the category enumerator,
    ''' then overwritten from the registered-filter list when a name matches.
    ''' </summary>
    Private m_DxFilterInfo As QuartzTypeLib.IFilterInfo
    Private m_DxFilterRegInfo As QuartzTypeLib.IRegFilterInfo
    Private m_PinPropInfo As FSFWRAPLib.PinPropInfo = Nothing


    ''' <summary>
    ''' Set by the host; while it is True, GetBitmap returns Nothing at once.
    ''' </summary>
    Private m_ExitActive As Boolean
    Private m_StartActive As Boolean


    Private m_DxPinOut As QuartzTypeLib.IPinInfo
    Private m_DxPinIn As QuartzTypeLib.IPinInfo
    ''' <summary>
    ''' A non-Nothing value is all IsConnected checks.
    ''' </summary>
    Private m_DxFilGraphManager As QuartzTypeLib.FilgraphManagerClass
#End Region

    Private Enum GraphState As Integer
        StateStopped
        StatePaused
        StateRunning
    End Enum

    ''' <summary>
    ''' ShowFormat makes ConnectToCamera open the format page, save the chosen format, and start
    ''' Play after connecting.
    ''' </summary>
    Private Enum OptionEnum As Byte
        None = 0
        ShowFormat = 1
    End Enum

    ''' <summary>
    ''' Returns "OK" on reaching the end, even if the device or its pins were not found. Only an
    ''' empty-device case returns an error text, which starts with "#". A missing SampleGrabber
    ''' throws, and pin-connection errors propagate to the caller.
    ''' </summary>
    Private Function ConnectToCamera(ByVal CameraName As String, ByVal PinInputIndex As Integer, ByVal Opt As OptionEnum) As String
        Dim found As Boolean
        Dim definf As New Object
        Dim fopt As New Object
        Dim RegInfo As QuartzTypeLib.IRegFilterInfo

        Dim camCol As QuartzTypeLib.IAMCollection

        ' An empty name falls back to the first enumerated device. For example, "[DX] Cam" is
        ' reduced to "Cam" before matching.
        If CameraName Is Nothing OrElse CameraName.Length = 0 Then
            Dim FCameras As New List(Of String)
            GetCameras(FCameras)
            If FCameras.Count > 0 Then
                CameraName = FCameras(0).Replace("[DX] ", "")
            Else
                Return "#No Capturing device found"
            End If

            If CameraName Is Nothing Then
                Return "#Error - No Device found"
            End If
        End If

        ' Stops streaming and drops the old graph before a new one is built, so a reconnect always
        ' starts from a clean graph.
        Play = False
        Dim xinfCap As QuartzTypeLib.IFilterInfo = Nothing
        DisconnectFromCamera()

        m_DxFilGraphManager = New QuartzTypeLib.FilgraphManagerClass
        ' DoEvents here and in the loops below processes pending window messages during COM
        ' enumeration, which can also deliver timer ticks.
        Application.DoEvents()

        Dim j As Integer
        camCol = m_DxFilGraphManager.RegFilterCollection

        For j = 0 To camCol.Count - 1
            camCol.Item(j, definf)

            RegInfo = definf
            ' Uses the first registered filter named exactly "SampleGrabber". If none exists,
            ' xinfCap stays Nothing and the exception further down is thrown.
            If RegInfo.Name = "SampleGrabber" Then
                RegInfo.Filter(fopt)
                xinfCap = fopt

                m_DxCapStill = New CAPSTILLLib.VBGrabberClass
                m_DxCapStill.FilterInfo = xinfCap
                Exit For
            End If
            Application.DoEvents()
        Next j

        'Find Video Input
        m_DxFilterInfo = Nothing
        Dim i As FSFWRAPLib.IVBCollection
        Dim fc As New FSFWRAPLib.FilterCatEnumerator
        Dim f As FSFWRAPLib.IFilterClass

        i = fc.Category(m_StringCategory)

        ' get the DirectShow video devices (webcams)
        For Each f In i
            ' check if requested device
            If f.Name = CameraName Then
                ' Create adds the device filter to this graph, so its pins can later be connected
                ' within the same graph.
                definf = f.Create(m_DxFilGraphManager)
                m_DxFilterInfo = definf

                m_DeviceName = CameraName
                Exit For
            End If
            Application.DoEvents()
        Next

        'Find the Filter Info
        camCol = m_DxFilGraphManager.RegFilterCollection

        ' The match is by exact name. When a registered filter has the device's name, its filter
        ' info replaces the one created above.
        For j = 0 To camCol.Count - 1
            camCol.Item(j, definf)

            m_DxFilterRegInfo = definf
            If m_DxFilterRegInfo.Name = CameraName Then
                m_DxFilterRegInfo.Filter(fopt)
                m_DxFilterInfo = fopt
                Exit For
            End If
            Application.DoEvents()
        Next j

        'Find and connect the Pin
        Dim xcb As New FSFWRAPLib.CrossbarInfo

        If Not m_DxFilterInfo Is Nothing Then
            Try
                ' Routes the requested input to crossbar output 0 and forces the PAL_B video
                ' standard. Devices without a crossbar throw here, and the error is ignored.
                xcb.SetFilter(m_DxFilterInfo)
                xcb.Route(PinInputIndex, 0)
                If xcb.Standard <> FSFWRAPLib.tagAnalogVideoStandard.AnalogVideo_PAL_B Then
                    xcb.Standard = FSFWRAPLib.tagAnalogVideoStandard.AnalogVideo_PAL_B
                End If
            Catch ex As Exception
            End Try

            'Output
            camCol = m_DxFilterInfo.Pins
            ' Stops at the first pin with Direction 1, which is an output pin in DirectShow. If
            ' none qualifies, m_DxPinOut is left as the last pin enumerated and m_PinPropInfo
            ' stays Nothing.
            For j = 0 To camCol.Count - 1
                camCol.Item(j, definf)
                m_DxPinOut = definf

                If m_DxPinOut.Direction = 1 Then
                    m_PinPropInfo = New FSFWRAPLib.PinPropInfo
                    m_PinPropInfo.Pin = m_DxPinOut
                    Exit For
                End If
                Application.DoEvents()
            Next j

            ' create stream config
            Dim sc As FSFWRAPLib.StreamConfig = New FSFWRAPLib.StreamConfig()

            'Load Settings
            If Not m_DxPinOut Is Nothing Then
                sc.Pin = m_DxPinOut

                ' The saved format is restored before the pin is connected, so the connection
                ' negotiates with that format.
                LoadVideoSettings(sc, CameraName, PinInputIndex)
            End If

            ' The format page opens on the output pin before it is connected. The result is saved
            ' only if the pin supports stream configuration.
            If Opt = OptionEnum.ShowFormat Then
                'Videoformatdisplay
                m_PinPropInfo.ShowPropPage(0)
                If sc.SupportsConfig <> 0 Then
                    'Save Setting if given
                    SaveVideoSettings(sc, CameraName, PinInputIndex)
                End If
            End If

            Dim iniState As Integer = 1000
            Dim t As Integer = 0
            Dim b As Boolean = False
            m_DxFilGraphManager.GetState(iniState, t)

            'Input
            found = False
            camCol = Nothing

            ' Takes the grabber's first pin with Direction 0 (an input pin) and connects the
            ' device output to it.
            If Not xinfCap Is Nothing Then
                camCol = xinfCap.Pins
                For j = 0 To camCol.Count - 1
                    camCol.Item(j, definf)
                    m_DxPinIn = definf
                    If m_DxPinIn.Direction = 0 Then

                        ' The first input pin of the grabber takes the stream, whichever crossbar
                        ' input was routed above.
                        m_DxPinOut.Connect(m_DxPinIn)
                        Debug.WriteLine("Device In: " & xinfCap.Name & " -> Device Out: " & m_DxFilterRegInfo.Name)
                        Debug.WriteLine("Pin In: " & m_DxPinIn.Name & " -> Pin Out: " & m_DxPinOut.Name)


                        found = True
                        m_PinInputIndex = PinInputIndex

                        Exit For
                    End If

                    Application.DoEvents()
                Next j
            Else
                Throw New Exception("Error while connecting. FilterInfo is Nothing")
            End If

            If found Then
                ' Only the format-dialog path starts streaming itself. A plain connect leaves Play
                ' False, so the host must set Play to True.
                If Opt = OptionEnum.ShowFormat Then Play = True

                If b And CameraName.ToLower.Contains("sphere") Then
                    fSphereCam = New frmSphereCam(0)
                    m_HasSphereDialog = True
                End If

                ' The graph runs only after a successful pin connection. Otherwise the function
                ' still returns "OK" with an idle graph.
                m_DxFilGraphManager.Run()
            End If
        End If

        Return "OK"
    End Function

    Public ReadOnly Property HasSphereDialog As Boolean
        Get
            Return m_HasSphereDialog
        End Get
    End Property

    Public ReadOnly Property HasInputDialog As Boolean Implements VideoInputInterface.HasInputDialog
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property HasFormatDialog As Boolean Implements VideoInputInterface.HasFormatDialog
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Returns True when there is no sphere dialog as well. False comes only from an exception
    ''' while showing it.
    ''' </summary>
    Public Function ShowShereProperties() As Boolean
        Dim retvar As Boolean

        Try
            If HasSphereDialog Then
                fSphereCam.Show()
            End If
            retvar = True
        Catch ex As Exception
            retvar = False
        End Try

        Return retvar
    End Function

    ''' <summary>
    ''' m_DeviceName and m_PinInputIndex are passed as values before ConnectToCamera disconnects,
    ''' which clears both fields. The current device is therefore rebuilt with the format page
    ''' shown.
    ''' </summary>
    Public Function ShowFormatDialog() As Boolean Implements VideoInputInterface.ShowFormatDialog
        Dim retvar As String = ""
        retvar = ConnectToCamera(m_DeviceName, m_PinInputIndex, OptionEnum.ShowFormat)

        If retvar <> "OK" Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Needs a filter from an earlier ConnectToCamera or GetPinName call. It opens that filter's
    ''' property page through SinkInfo.
    ''' </summary>
    Public Function ShowInputDialog() As Boolean Implements VideoInputInterface.ShowInputDialog
        If m_DxFilterInfo Is Nothing Then
            Return False
        Else
            Dim SinkInfo As New FSFWRAPLib.SinkInfo
            SinkInfo.Filter = m_DxFilterInfo
            SinkInfo.ShowPropPage(0)
            Return True
        End If
    End Function


    ''' <summary>
    ''' Restores a stream format saved earlier for this device and input, from the dx folder under
    ''' the application directory.
    ''' </summary>
    Private Function LoadVideoSettings(ByRef Obj As FSFWRAPLib.StreamConfig, ByVal CameraName As String, ByVal PinInputIndex As Integer) As Boolean
        Dim fif As New FileInfo(IO.Path.Combine(My.Application.Info.DirectoryPath & "\", CreateFileName(CameraName, PinInputIndex)))
        Dim fileReset As New FileInfo(IO.Path.Combine(My.Application.Info.DirectoryPath & "\dx\", "reset.ax"))

        ' If the reset.ax marker exists and configuration is supported, the format is restored and
        ' the marker deleted. If Restore throws, the method returns False and the marker is kept.
        If fileReset.Exists AndAlso Obj.SupportsConfig Then
            Try
                Obj.Restore(fif.FullName)
                fileReset.Delete()
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If

        ' Checked before SupportsConfig, so a device without saved settings returns False without
        ' being queried.
        If Not fif.Exists Then
            ' no settings available
            Return False
        End If

        If Obj.SupportsConfig = 0 Then
            Return False
        End If


        ' Variant Lesen - Data mit Setting
        Try
            Obj.Restore(fif.FullName)
        Catch ex As Exception
            ' A failed restore deletes the settings file, so the next connect starts from the
            ' device default. The method still returns True.
            Try
                ' datei ist wahrscheinlich beschädigt, datei löschen
                fif.Delete()
            Catch ex2 As Exception
            End Try
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Builds a relative path such as "dx\NAME-PIN0.ax", with characters outside the allowed list
    ''' replaced.
    ''' </summary>
    Private Function CreateFileName(ByVal CameraName As String, ByVal PinIndex As Integer) As String
        ' Liste der Zeichen, die der Dateiname enthalten darf
        Dim res As String = "video.ax"
        Dim NewName As String = ""
        Dim lst As String = "ABCDEFGHKIJKLMNOPQRSTUVWXYZ._-0123456789"

        ' Nothing or an empty name yields "dx\video.ax" for every pin index.
        If CameraName IsNot Nothing AndAlso CameraName.Length > 0 Then
            CameraName = CameraName.ToUpper()
            CameraName = CameraName.Replace(" ", "_")

            ' Zeichenketten säubern

            For i As Integer = 0 To CameraName.Length - 1
                ' Worked example: "USB Cam (2)" with pin 0 becomes "USB_CAM_(2)", then
                ' "USB_CAM__2_", giving "dx\USB_CAM__2_-PIN0.ax". Letters outside A-Z, such as
                ' accented ones, also become "_".
                If lst.Contains(CameraName.Substring(i, 1)) Then
                    NewName &= CameraName.Substring(i, 1)
                Else
                    NewName &= "_"
                End If
            Next

            res = NewName & "-PIN" & PinIndex.ToString & ".ax"
        End If

        res = "dx\" & res

        Return res
    End Function

    ''' <summary>
    ''' Names a settings file after the output pin, falling back to "video.ax" when there is no pin
    ''' or reading its name fails.
    ''' </summary>
    Private Function GetFileName() As String
        Try
            If m_DxPinOut Is Nothing Then Return "video.ax"

            Return m_DxPinOut.Name & ".ax"
        Catch ex As Exception
            Return "video.ax"
        End Try
    End Function

    Private Function SaveVideoSettings(ByRef Obj As FSFWRAPLib.StreamConfig, ByVal CameraName As String, ByVal PinInputIndex As Integer) As Boolean
        Dim fif As New FileInfo(IO.Path.Combine(My.Application.Info.DirectoryPath & "\", CreateFileName(CameraName, PinInputIndex)))

        Try
            ' Creates the dx folder on first save. Any failure in creating the folder or writing
            ' the format returns False.
            If Not fif.Directory.Exists Then fif.Directory.Create()


            Obj.SaveCurrentFormat(fif.FullName)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public ReadOnly Property GrabTime As Integer Implements VideoInputInterface.GrabTime
        Get
            Return m_GrabTime
        End Get
    End Property

    ''' <summary>
    ''' Throttles by m_FrameRateTime, guards against re-entry, refreshes the frame, and raises
    ''' ImageArrayIsReady when a new frame arrived. GrabTime records how long the work took.
    ''' </summary>
    Private Sub TimerGrab_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerGrab.Tick
        Dim ImageIsNew As Boolean
        Dim GrabTimeWatch As Stopwatch

        ' With the minimum value 1, no time check is done and every tick grabs.
        If m_FrameRateTime > 1 Then
            Dim t As TimeSpan = Now.Subtract(OldGrabTime)
            If t.TotalMilliseconds < m_FrameRateTime Then
                Exit Sub
            End If
        End If

        ' Set before the grab and cleared at the end, so a tick delivered during the grab on the
        ' same thread returns at once.
        If TimeImageIsActiveFlag Then
            Exit Sub
        End If


        ' Grabber Flag
        TimeImageIsActiveFlag = True

        'GrabTime
        OldGrabTime = Now

        GrabTimeWatch = New Stopwatch
        GrabTimeWatch.Start()

        'Get Image
        ImageIsNew = CreateBitmapArray(m_ImageSize, m_BitsPerPixel, m_Stride)

        ' The demo watermark is applied only when the licence level is Demo or lower. If
        ' drawing throws, the frame is sent without it.
        If Now.Year > 2009 Then
            If cDongle.GetDongle(MyBase.ToString()) <= TB_Interface.clsInterfaces.DongleEnum.Demo Then
                Try
                    Dim bmp = ArrayToBitmapData(m_ImageBufferArray, m_ImageSize, PixelFormatInBytes(m_BitsPerPixel / 8), m_Stride, True)
                    Using g = Graphics.FromImage(bmp)
                        ' Now.Ticks counts 100 ns units, so dividing by 2,500,000 moves the
                        ' caption one pixel every quarter second. On a 320-pixel-wide image it
                        ' wraps to x=0 every 80 seconds.
                        g.DrawString("DirectX Input plugin demo (slower FPS mode)", New Font("arial", 10, FontStyle.Italic) _
                            , Drawing.Brushes.Gray, CSng((Now.Ticks / 2500000.0) Mod m_ImageSize.Width), 0)
                    End Using

                    'Set ImageArrayByte
                    m_ImageBufferArray = BitmapDataToArray(bmp)
                Catch ex As Exception

                End Try
            End If
        End If

        'Stop Watch for Grab Time
        GrabTimeWatch.Stop()
        ' ElapsedMilliseconds is a Long, and Option Strict Off lets it narrow to Integer here.
        m_GrabTime = GrabTimeWatch.ElapsedMilliseconds


        'Send Image.. 
        If ImageIsNew Then
            Try
                ThreadHelp(3, m_ImageIdentifier, "clsDx:ImageArrayIsReady " & vbTab & _
                           " | " & ImageSize.ToString & ", " & m_BitsPerPixel.ToString & ", " & Stride.ToString)

                ' Exceptions thrown by event handlers are caught and only written to the debug
                ' output, so the timer keeps running.
                RaiseEvent ImageArrayIsReady(m_ImageIdentifier, m_ImageSize, m_BitsPerPixel, Stride)
            Catch ex As Exception
                Debug.WriteLine(ex.Message)
            End Try
        Else
            'Calculate new GrabTime
            If m_FrameRateTime = 1 Then
                ' Moves FrameRateTime off 1 so the time check starts applying. OldGrabTime set
                ' five seconds ahead then delays the next grab by about 5.002 s.
                m_FrameRateTime = 2
            End If
            OldGrabTime = Now.Add(New TimeSpan(0, 0, 5))
        End If

        'Grabber Flag
        TimeImageIsActiveFlag = False
    End Sub

    ''' <summary>
    ''' Checks and, if needed, installs the COM libraries before anything is enumerated, then fixes
    ''' the device category used by GetCameras and ConnectToCamera.
    ''' </summary>
    Public Sub New()
        CheckDlls()

        m_StringCategory = "{860BB310-5D01-11d0-BD3B-00A0C911CE86}"
    End Sub

    Private Sub CheckDlls()
        CheckDlls(False)
    End Sub

    ''' <summary>
    ''' For each of three libraries, writes the embedded copy and registers it when the file is
    ''' missing or Reset is True. On Error Resume Next skips failed steps, such as writing to a
    ''' protected system folder.
    ''' </summary>
    Private Sub CheckDlls(ByVal Reset As Boolean)
        ' Prüft und installiert quartz.dll bzw. CapStill.dll. Diese Bibliotheken sind notwendig, um über den DirectShow
        ' Bilder abfragen zu könne. Hierzu wird regsvr32 verwendet, um die Bibliotheken in der Registrierung zu registrieren.

        On Error Resume Next

        Dim fi As FileInfo
        Dim Missing As Boolean
        Dim SystemPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.System)

        Missing = False

        ' Check Quartz
        fi = New FileInfo(SystemPath & "\quartz.dll")
        If Not fi.Exists Then
            Missing = True
        End If
        If Not fi.Exists Or Reset Then
            File.WriteAllBytes(fi.FullName, My.Resources.quartz)
            ' regsvr32 runs silently with /s. Process.Start does not wait for it to finish, so the
            ' 100 ms sleep gives it only a short head start.
            System.Diagnostics.Process.Start("regsvr32.exe", """" & fi.FullName & """ /s")
            Threading.Thread.Sleep(100)
        End If

        ' Check CapStill
        fi = New FileInfo(SystemPath & "\CapStill.dll")
        If Not fi.Exists Then
            Missing = True
        End If
        If Not fi.Exists Or Reset Then
            File.WriteAllBytes(fi.FullName, My.Resources.CapStill)
            System.Diagnostics.Process.Start("regsvr32.exe", """" & fi.FullName & """ /s")
            Threading.Thread.Sleep(100)
        End If

        ' Check FSFWrap
        fi = New FileInfo(SystemPath & "\FSFWrap.dll")
        If Not fi.Exists Then
            Missing = True
        End If
        If Not fi.Exists Or Reset Then
            File.WriteAllBytes(fi.FullName, My.Resources.FSFWrap)
            System.Diagnostics.Process.Start("regsvr32.exe", """" & fi.FullName & """ /s")
            Threading.Thread.Sleep(100)
        End If

        ' The restart notice appears only when a file was missing, not after a forced Reset.
        ' ServiceNotification shows it without an owner window.
        If Missing Then MessageBox.Show("DirectX DirectShow installed. Software needs to be restarted to use this Capture driver.", Application.ProductName & ":clsDx.CheckDlls", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1, MessageBoxOptions.ServiceNotification, False)
    End Sub


#Region "Properties, Methodes"
    ''' <summary>
    ''' Accepts one "Cmd|Param" string or a List(Of String) of them, and returns the Boolean result
    ''' of the last recognised command. A bare string such as "HasSphereDialog" gets "|" appended,
    ''' so Cmd is "HasSphereDialog" and Param is empty.
    ''' </summary>
    Public Function AdditionalModulFunction(ByRef VariantData As Object) As Object Implements GlobalInterface.AdditionalModulFunction
        Dim varRet As Boolean = False
        Dim L As List(Of String)
        Dim Cmd As String, Param As String

        Try
            ' A Nothing argument or an unsupported type throws here, and the Catch block makes the
            ' call return False.
            If VariantData.GetType Is GetType(String) Then
                L = New List(Of String)
                Param = CStr(VariantData)
                If Not Param.Contains("|") Then
                    Param &= "|"
                End If
                L.Add(Param)
            Else
                L = DirectCast(VariantData, List(Of String))
            End If

            For Each Param In L
                If Not Param Is Nothing Then
                    If Param.Contains("|") Then
                        ' Only the text before the first "|" is compared. Unknown commands leave
                        ' varRet unchanged.
                        Cmd = Param.Split("|")(0)
                        Param = Param.Split("|")(1)

                        If Cmd = "HasSphereDialog" Then varRet = HasSphereDialog
                        If Cmd = "ShowShereProperties" Then varRet = ShowShereProperties()
                    End If
                End If
            Next

        Catch ex As Exception

        End Try

        Return varRet
    End Function


    ''' <summary>
    ''' The host sets this during shutdown. GetBitmap checks it before each grab.
    ''' </summary>
    Public Property ExitActive As Boolean Implements VideoInputInterface.ExitActive
        Get
            Return m_ExitActive
        End Get

        Set(ByVal value As Boolean)
            m_ExitActive = value
        End Set
    End Property

    Public Property StartActive As Boolean Implements VideoInputInterface.StartActive
        Get
            Return m_StartActive
        End Get
        Set(ByVal value As Boolean)
            m_StartActive = value
        End Set
    End Property

    Public Property ClassKeyName As String Implements GlobalInterface.ClassKeyName
        Get
            Return m_ClassKeyName
        End Get

        Set(ByVal value As String)
            m_ClassKeyName = value
        End Set
    End Property

    Public Property ClassDescription As String Implements GlobalInterface.ClassDescription
        Get
            Return m_ClassDescription
        End Get

        Set(ByVal value As String)
            m_ClassDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Has no body, so it always returns 0, the Integer default.
    ''' </summary>
    Function ReceiveCommand(ByVal Cmd As String, ByVal Value As Object) As Integer Implements GlobalInterface.ReceiveCommand

    End Function


    Public Property ClassOrdnerNumber As Integer Implements GlobalInterface.ClassOrdnerNumber
        Get
            Return m_ClassOrdnerNumber
        End Get
        Set(ByVal value As Integer)
            m_ClassOrdnerNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Passed with each ImageArrayIsReady event. m_Stride is also handed to CreateBitmapArray and
    ''' ArrayToBitmapData on each tick.
    ''' </summary>
    Public Property Stride As Integer Implements VideoInputInterface.Stride
        Get
            Return m_Stride
        End Get
        Set(ByVal value As Integer)
            m_Stride = value
        End Set
    End Property


    ''' <summary>
    ''' These input handlers are empty, so keyboard and mouse input sent to this class is ignored.
    ''' </summary>
    Public Sub KeyboardKeyDownExt(sender As Object, e As KeyEventArgs) Implements MouseKeyInInterface.KeyboardKeyDownExt

    End Sub

    Public Sub KeyboardKeyPressExt(sender As Object, e As KeyPressEventArgs) Implements MouseKeyInInterface.KeyboardKeyPressExt

    End Sub

    Public Sub KeyboardKeyUpExt(sender As Object, e As KeyEventArgs) Implements MouseKeyInInterface.KeyboardKeyUpExt

    End Sub

    Public Sub MouseDownExt(sender As Object, e As MouseEventArgs) Implements MouseKeyInInterface.MouseDownExt

    End Sub

    Public Sub MouseMoveExt(sender As Object, e As MouseEventArgs) Implements MouseKeyInInterface.MouseMoveExt

    End Sub

    Public Sub MouseUpExt(sender As Object, e As MouseEventArgs) Implements MouseKeyInInterface.MouseUpExt

    End Sub


#End Region

    Public Property LinkId As Integer Implements VideoInputInterface.LinkId
        Get
            Return m_LinkId
        End Get
        Set(value As Integer)
            m_LinkId = value
        End Set
    End Property

    ''' <summary>
    ''' Makes Dispose(Boolean) run its cleanup once; later calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean = False        ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Disconnecting first stops the timer and releases the graph, then the timer itself is
        ' disposed.
        If Not Me.disposedValue Then
            DisconnectFromCamera()
            TimerGrab.Dispose()
            Me.Finalize()
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Platzieren Sie Bereinigungscode in der Überschreibung oben von "Dispose (ByVal-Datenträger als Boolean)".
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' The licence level is looked up under the key MyBase.ToString(). The tick handler uses the
    ''' same key to decide on the watermark.
    ''' </summary>
    Public Property Dongle As DongleEnum Implements GlobalInterface.Dongle
        Get
            Return cDongle.GetDongle(MyBase.ToString())
        End Get
        Set(value As DongleEnum)
            ' Values above Normal ask the host for a dongle and keep the current level if the
            ' answer is None. Normal is downgraded to Demo unless the stored DirectShow
            ' dongle setting has the expected text.
            If value > DongleEnum.Normal Then
                Dim d As DongleEnum = TB_Interface.Functions.modFunctions.DongleRequest(MyBase.ToString())
                If d <> DongleEnum.None Then
                    cDongle.SetDongle(MyBase.ToString(), d)
                End If
            Else
                If value = DongleEnum.Normal AndAlso GetSetting("TB-WebCam_Net", "Dongle", "DirectShow", "") <> "ALTAZO GmbH" Then
                    value = DongleEnum.Demo
                End If

                cDongle.SetDongle(MyBase.ToString(), value)
            End If
        End Set
    End Property

    Public ReadOnly Property HasOptionsDialog As Boolean Implements VideoInputInterface.HasOptionsDialog
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Yes sets the flip flag and No clears it. The method always returns True.
    ''' </summary>
    Public Function ShowOptionsDialog() As Boolean Implements VideoInputInterface.ShowOptionsDialog
        If MessageBox.Show("Use memory flip (Otherwise image is upside down)?", "DirectX", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then
            m_FlipMemory = True
        Else
            m_FlipMemory = False
        End If
        Return True
    End Function

    Public Property ClassAboutInfo As String Implements GlobalInterface.ClassAboutInfo
        Get
            Return m_ClassAboutInfo
        End Get
        Set(value As String)
            m_ClassAboutInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Always returns Nothing, so callers must handle a missing dictionary.
    ''' </summary>
    Public ReadOnly Property CommandDictionary As Dictionary(Of String, Object) Implements GlobalInterface.CommandDictionary
        Get
            Return Nothing
        End Get
    End Property
End Class
