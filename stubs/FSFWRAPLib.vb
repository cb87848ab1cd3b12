' Stand-in for the DirectShow filter wrapper type library (FSFWrap.dll): device enumeration,
' stream formats, property pages and crossbars of the stand-in cameras of Devices.vb.
Imports System.IO
Imports System.Runtime.InteropServices
Imports QuartzTypeLib

Namespace FSFWRAPLib

    Public Interface IVBCollection
        Inherits IEnumerable
    End Interface

    Public Interface IFilterClass
        ReadOnly Property Name As String
        Function Create(ByVal Graph As Object) As Object
    End Interface

    Public Enum tagAnalogVideoStandard
        AnalogVideo_None = 0
        AnalogVideo_NTSC_M = 1
        AnalogVideo_PAL_B = 16
    End Enum

    Public Class FilterCatEnumerator
        Private Const VideoInputCategory As String = "{860BB310-5D01-11d0-BD3B-00A0C911CE86}"

        ' The cameras for the video input category, nothing for any other.
        Public Function Category(ByVal Guid As String) As IVBCollection
            Dim L As New List(Of Object)
            If String.Equals(Guid, VideoInputCategory, StringComparison.OrdinalIgnoreCase) Then
                For Each d As Device In Device.All()
                    L.Add(New FilterClass(d))
                Next
            End If
            Return New AMCollection(L)
        End Function
    End Class

    Friend Class FilterClass
        Implements IFilterClass

        Private ReadOnly m_Device As Device

        Public Sub New(ByVal Dev As Device)
            m_Device = Dev
        End Sub

        Public ReadOnly Property Name As String Implements IFilterClass.Name
            Get
                Return m_Device.Name
            End Get
        End Property

        ' Adds the camera's filter to the graph.
        Public Function Create(ByVal Graph As Object) As Object Implements IFilterClass.Create
            Return New FilterInfo(Graph, m_Device.Name, m_Device)
        End Function
    End Class

    Public Class StreamConfig
        Public Pin As IPinInfo

        ' Non-zero for a camera's output pin.
        Public ReadOnly Property SupportsConfig As Integer
            Get
                Return If(TypeOf Pin Is PinInfo AndAlso CType(Pin, PinInfo).Filter.Device IsNot Nothing, 1, 0)
            End Get
        End Property

        Public Sub SaveCurrentFormat(ByVal FileName As String)
            Dim s As Size = CType(Pin, PinInfo).Format
            File.WriteAllText(FileName, s.Width & "x" & s.Height)
        End Sub

        ' Throws on a file that does not hold one of the offered formats.
        Public Sub Restore(ByVal FileName As String)
            Dim wh As String() = File.ReadAllText(FileName).Trim().Split("x"c)
            Dim s As New Size(Integer.Parse(wh(0)), Integer.Parse(wh(1)))
            If Array.IndexOf(Device.Formats, s) < 0 Then Throw New InvalidDataException("No format in " & FileName)
            CType(Pin, PinInfo).Format = s
        End Sub
    End Class

    Public Class PinPropInfo
        Public Pin As IPinInfo

        Public Sub ShowPropPage(ByVal hWnd As Integer)
            Dim p As PinInfo = Pin
            p.Format = Device.ChooseFormat(p.Format)
        End Sub
    End Class

    Public Class SinkInfo
        Public Filter As IFilterInfo

        Public Sub ShowPropPage(ByVal hWnd As Integer)
            Dim f As FilterInfo = Filter
            Dim p As PinInfo = Nothing
            f.Pins.Item(0, p)
            f.Device.ShowProperties(p.Format)
        End Sub
    End Class

    Public Class CrossbarInfo
        Private m_Device As Device
        Public Standard As tagAnalogVideoStandard = tagAnalogVideoStandard.AnalogVideo_None

        ' Throws for a camera without crossbar inputs.
        Public Sub SetFilter(ByVal Filter As Object)
            Dim d As Device = CType(Filter, FilterInfo).Device
            If d Is Nothing OrElse d.Inputs.Length = 0 Then Throw New COMException("No crossbar on this filter")
            m_Device = d
        End Sub

        Public ReadOnly Property Inputs As Integer
            Get
                Return m_Device.Inputs.Length
            End Get
        End Property

        ' Direction 1 names the inputs.
        Public ReadOnly Property Name(ByVal Direction As Integer, ByVal Index As Integer) As String
            Get
                ' Direction is ignored, so every direction returns an input name, whereas a
                ' crossbar also has output pins to name.
                Return m_Device.Inputs(Index)
            End Get
        End Property

        ' Throws for an input that does not exist.
        Public Sub Route(ByVal InputIndex As Integer, ByVal OutputIndex As Integer)
            ' Only the input index is checked and OutputIndex is ignored, so nothing is switched
            ' and the frames stay the same for any input, whereas a real crossbar routes the
            ' chosen input pin to the output pin.
            If InputIndex < 0 OrElse InputIndex >= m_Device.Inputs.Length Then Throw New COMException("No input " & InputIndex)
        End Sub
    End Class

End Namespace
