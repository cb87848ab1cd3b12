' Stand-in for the DirectShow filter graph type library (quartz.dll): a graph of the stand-in
' cameras of Devices.vb and one sample grabber, with the members that clsDx calls.
Namespace QuartzTypeLib

    Public Interface IAMCollection
        ReadOnly Property Count As Integer
        Sub Item(ByVal Index As Integer, ByRef Obj As Object)
    End Interface

    Public Interface IRegFilterInfo
        ReadOnly Property Name As String
        Sub Filter(ByRef Obj As Object)
    End Interface

    Public Interface IFilterInfo
        ReadOnly Property Name As String
        ReadOnly Property Pins As IAMCollection
    End Interface

    Public Interface IPinInfo
        ReadOnly Property Name As String
        ReadOnly Property Direction As Integer
        Sub Connect(ByVal Pin As Object)
        Sub Disconnect()
    End Interface

    Public Class FilgraphManagerClass
        Friend Running As Boolean

        ' "SampleGrabber" and each stand-in camera, as registered filters that join this graph.
        Public ReadOnly Property RegFilterCollection As IAMCollection
            Get
                Dim L As New List(Of Object) From {New RegFilterInfo(Me, "SampleGrabber", Nothing)}
                For Each d As Device In Device.All()
                    L.Add(New RegFilterInfo(Me, d.Name, d))
                Next
                Return New AMCollection(L)
            End Get
        End Property

        ''' <summary>
        ''' This only sets the flag that CapToMem checks, whereas DirectShow's Run starts data
        ''' flowing through the connected filters.
        ''' </summary>
        Public Sub Run()
            Running = True
        End Sub

        Public Sub [Stop]()
            Running = False
        End Sub

        ' 0 stopped, 2 running.
        Public Sub GetState(ByVal TimeOut As Integer, ByRef State As Integer)
            State = If(Running, 2, 0)
        End Sub
    End Class

    ' Also the collection of FSFWRAPLib, whose For Each walks it.
    Friend Class AMCollection
        Implements IAMCollection, FSFWRAPLib.IVBCollection

        Private ReadOnly m_Items As List(Of Object)

        Public Sub New(ByVal Items As List(Of Object))
            m_Items = Items
        End Sub

        Public ReadOnly Property Count As Integer Implements IAMCollection.Count
            Get
                Return m_Items.Count
            End Get
        End Property

        Public Sub Item(ByVal Index As Integer, ByRef Obj As Object) Implements IAMCollection.Item
            Obj = m_Items(Index)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_Items.GetEnumerator()
        End Function
    End Class

    Friend Class RegFilterInfo
        Implements IRegFilterInfo

        Private ReadOnly m_Graph As FilgraphManagerClass
        Private ReadOnly m_Device As Device

        Public Sub New(ByVal Graph As FilgraphManagerClass, ByVal Name As String, ByVal Dev As Device)
            m_Graph = Graph
            Me.Name = Name
            m_Device = Dev
        End Sub

        Public ReadOnly Property Name As String Implements IRegFilterInfo.Name

        ' Adds a new instance of this filter to the graph.
        Public Sub Filter(ByRef Obj As Object) Implements IRegFilterInfo.Filter
            Obj = New FilterInfo(m_Graph, Name, m_Device)
        End Sub
    End Class

    ' A camera filter has one output pin, the grabber one input pin.
    Friend Class FilterInfo
        Implements IFilterInfo

        Friend ReadOnly Graph As FilgraphManagerClass
        Friend ReadOnly Device As Device
        Private ReadOnly m_Pins As New List(Of Object)

        Public Sub New(ByVal FilterGraph As Object, ByVal Name As String, ByVal Dev As Device)
            Graph = FilterGraph
            Me.Name = Name
            Device = Dev
            If Dev Is Nothing Then
                m_Pins.Add(New PinInfo(Me, "Input", 0))
            Else
                m_Pins.Add(New PinInfo(Me, "Capture", 1))
            End If
        End Sub

        Public ReadOnly Property Name As String Implements IFilterInfo.Name

        Public ReadOnly Property Pins As IAMCollection Implements IFilterInfo.Pins
            Get
                Return New AMCollection(m_Pins)
            End Get
        End Property
    End Class

    Friend Class PinInfo
        Implements IPinInfo

        Friend ReadOnly Filter As FilterInfo
        Friend Peer As PinInfo
        ' The current format of a camera's output pin.
        Friend Format As New Size(320, 240)

        Public Sub New(ByVal Owner As FilterInfo, ByVal Name As String, ByVal Direction As Integer)
            Filter = Owner
            Me.Name = Name
            Me.Direction = Direction
        End Sub

        Public ReadOnly Property Name As String Implements IPinInfo.Name

        ' 1 output, 0 input.
        Public ReadOnly Property Direction As Integer Implements IPinInfo.Direction

        ''' <summary>
        ''' This only links the two pins to each other, with no media type negotiation and no check
        ''' of direction or of a pin already in use, whereas DirectShow's Connect negotiates a
        ''' format and fails on pins that don't fit.
        ''' </summary>
        Public Sub Connect(ByVal Pin As Object) Implements IPinInfo.Connect
            Peer = Pin
            Peer.Peer = Me
        End Sub

        Public Sub Disconnect() Implements IPinInfo.Disconnect
            If Peer IsNot Nothing Then Peer.Peer = Nothing
            Peer = Nothing
        End Sub
    End Class

End Namespace
