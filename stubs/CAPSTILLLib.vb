' Stand-in for the DirectShow still-capture type library (CapStill.dll): the sample grabber
' hands out frames of the stand-in camera whose output pin feeds it while the graph runs.
Imports System.Runtime.InteropServices
Imports QuartzTypeLib

Namespace CAPSTILLLib

    Public Interface IBitmapAccess
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
        ReadOnly Property Stride As Integer
        ' The address of the frame's first byte, valid until the next grab.
        ReadOnly Property Bits As Long
    End Interface

    Public Interface VBGrabber
        Property FilterInfo As IFilterInfo
        Function CapToMem() As IBitmapAccess
    End Interface

    Public Class VBGrabberClass
        Implements VBGrabber

        Private m_Frames As Integer
        Private m_Bits As IntPtr

        Public Property FilterInfo As IFilterInfo Implements VBGrabber.FilterInfo

        ' A new frame while the graph runs and a camera feeds the grabber's input, else Nothing.
        Public Function CapToMem() As IBitmapAccess Implements VBGrabber.CapToMem
            Dim f As QuartzTypeLib.FilterInfo = FilterInfo
            Dim pin As PinInfo = Nothing
            f.Pins.Item(0, pin)
            If Not f.Graph.Running OrElse pin.Peer Is Nothing Then Return Nothing
            Dim source As PinInfo = pin.Peer
            Dim frame As New BitmapAccess With {.Width = source.Format.Width, .Height = source.Format.Height}
            If m_Bits <> IntPtr.Zero Then Marshal.FreeHGlobal(m_Bits)
            m_Frames += 1
            m_Bits = source.Filter.Device.DrawFrame(source.Format, m_Frames, frame.Stride)
            frame.Bits = m_Bits.ToInt64()
            Return frame
        End Function
    End Class

    Friend Class BitmapAccess
        Implements IBitmapAccess

        Public Property Width As Integer Implements IBitmapAccess.Width
        Public Property Height As Integer Implements IBitmapAccess.Height
        Public Property Stride As Integer Implements IBitmapAccess.Stride
        Public Property Bits As Long Implements IBitmapAccess.Bits
    End Class

End Namespace
