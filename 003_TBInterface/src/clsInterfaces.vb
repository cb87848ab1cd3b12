Imports System.Drawing.Bitmap


''' <summary>
''' clsInterfaces inherits frmMessageBox, so it is a form type. Its nested interfaces and enums are
''' referred to as clsInterfaces.X, as DongleRequest does with DongleEnum.
''' </summary>
Public Class clsInterfaces
    Inherits frmMessageBox

#Region "Global Interface for Add-on classes"

    ''' <summary>
    ''' Each add-on interface below inherits this one, so every add-on must also implement
    ''' IDisposable.
    ''' </summary>
    Public Interface GlobalInterface
        Inherits IDisposable

        Property ClassKeyName() As String
        Property ClassAboutInfo() As String
        Property ClassDescription() As String
        Property LinkId() As Integer
        ReadOnly Property ClassIcon48x48() As Bitmap


        ''' <summary>
        ''' VariantData is passed ByRef, so the implementer can replace the caller's object as well
        ''' as return a result.
        ''' </summary>
        Function AdditionalModulFunction(ByRef VariantData As Object) As Object

        Property ExitActive() As Boolean
        Property StartActive() As Boolean

        ReadOnly Property CommandDictionary() As Dictionary(Of String, Object)
        ''' <summary>
        ''' Value is ByRef, so a handler can change it and the code that raised the event sees the
        ''' change afterwards.
        ''' </summary>
        Event SendCommand(ByVal Sender As Object, ByVal Cmd As String, ByRef Value As Object)
        Function ReceiveCommand(ByVal Cmd As String, ByVal Value As Object) As Integer

        Property ClassOrdnerNumber() As Integer
        ''' <summary>
        ''' Typed as the DongleEnum that DongleRequest returns.
        ''' </summary>
        Property Dongle() As DongleEnum
    End Interface

#End Region

#Region "Location"
    ''' <summary>
    ''' The values start at 1, so the default 0 of an unset AddressInterfaceEnum variable is none of
    ''' the named devices.
    ''' </summary>
    Public Enum AddressInterfaceEnum
        Device_1 = 1
        Device_2 = 2
        Device_3 = 3
        Device_4 = 4
        Device_5 = 5
        Device_6 = 6
        Device_7 = 7
    End Enum
#End Region

#Region "DongleMenum"
    ''' <summary>
    ''' None is 0, the default value, and is what DongleRequest returns for an empty entry.
    ''' </summary>
    Public Enum DongleEnum
        None
        Demo
        Normal
        Advanced
    End Enum
#End Region

#Region "Video DSP Interface"

    ''' <summary>
    ''' A DSP add-on both receives mouse and keyboard input and raises it as events, through the two
    ''' interfaces it inherits.
    ''' </summary>
    Public Interface VideoDspInterface
        Inherits GlobalInterface
        Inherits MouseKeyInInterface
        Inherits MouseKeyOutInterface

        ReadOnly Property HasOptionsDialog() As Boolean


        Function ShowOptionsDialog() As Boolean

        Property ImageNeeded() As Boolean
        ''' <summary>
        ''' The Graphics is passed ByRef, so the implementer may replace the object the caller
        ''' holds.
        ''' </summary>
        Function CalcDsp(ByVal SrcBitmap As Bitmap, ByRef gr As Graphics) As Integer


    End Interface

#End Region


#Region "Arbitrary Output Interface"

    Public Interface ArbitraryOutputInterface
        Inherits GlobalInterface

        Property AddressInterface() As AddressInterfaceEnum
        Property MainValue() As Integer
        Function ExtractComData() As Integer
        Property Data() As Object

    End Interface

#End Region

#Region "Video Output Interface"

    ''' <summary>
    ''' Only the receiving side of mouse and keyboard input is inherited, so this interface declares
    ''' no input events to raise.
    ''' </summary>
    Public Interface VideoOutputInterface
        Inherits GlobalInterface
        Inherits MouseKeyInInterface

        ''' <summary>
        ''' CalcOutput below takes DstBitmap and PaintOnExternalObject ByRef, so the implementer can
        ''' hand back a different bitmap and set the flag for the caller to read.
        ''' </summary>
        ReadOnly Property DisplayTime() As Integer

        'ImageSize: DirectShow oder Client B/H
        Function CalcOutput(ByRef DstBitmap As Bitmap, ByVal ImageClientSize As Size, ByRef PaintOnExternalObject As Boolean) As Integer
        Property ImageNeeded() As Boolean

    End Interface

#End Region

#Region "Video Input Interface"

    ''' <summary>
    ''' A frame is described by ImageSize, BitsPerPixel and Stride and held in ImageByteArray.
    ''' ImageArrayIsReady passes the same three descriptors together with an identifier.
    ''' </summary>
    Public Interface VideoInputInterface
        Inherits GlobalInterface
        Inherits MouseKeyInInterface
        Inherits MouseKeyOutInterface


        Event ImageArrayIsReady(ByVal ImageIdentifier As Integer, ByVal ImageSize As Size, ByVal BitsPerPixel As Integer, ByVal Stride As Integer)
        Property ImageSize() As Size
        Property BitsPerPixel() As Integer
        ''' <summary>
        ''' Stride is the number of bytes per row, at least width × BitsPerPixel / 8; for example, a
        ''' 640-pixel-wide 24-bit frame needs at least 1920 bytes per row.
        ''' </summary>
        Property Stride() As Integer
        Property ImageByteArray() As Byte()


        Event PlayStateHasChanged(ByVal Active As Boolean)
        ReadOnly Property GrabTime() As Integer
        Property Play() As Boolean
        Property FrameRateTime() As Integer
        ReadOnly Property IsConnected() As Boolean
        ReadOnly Property HasInputDialog() As Boolean
        ReadOnly Property HasFormatDialog() As Boolean
        ReadOnly Property HasOptionsDialog() As Boolean

        Function ConnectToCamera(ByVal CameraName As String) As String

        Function DisconnectFromCamera() As Integer
        ''' <summary>
        ''' The list is passed ByRef, so the implementer can fill the caller's list or replace it.
        ''' </summary>
        Sub GetCameras(ByRef L As List(Of String))

        Function ShowInputDialog() As Boolean
        Function ShowFormatDialog() As Boolean
        Function ShowOptionsDialog() As Boolean

    End Interface

#End Region

#Region "Mouse- und KeyboardEvents In"


    ''' <summary>
    ''' These methods match the signatures of Windows Forms mouse and key handlers, so a host
    ''' handler can forward its sender and arguments unchanged.
    ''' </summary>
    Public Interface MouseKeyInInterface

        Sub MouseMoveExt(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Sub MouseDownExt(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Sub MouseUpExt(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Sub KeyboardKeyDownExt(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Sub KeyboardKeyPressExt(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Sub KeyboardKeyUpExt(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    End Interface

#End Region

#Region "Mouse- und KeyboardEvents Out"


    ''' <summary>
    ''' Each event mirrors one method of MouseKeyInInterface.
    ''' </summary>
    Public Interface MouseKeyOutInterface

        Event MouseMoveEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Event MouseDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Event MouseUpEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Event KeyboardKeyDownEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Event KeyboardKeyPressEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Event KeyboardKeyUpEvent(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
    End Interface

#End Region


End Class
