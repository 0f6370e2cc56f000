' Logs USB monitoring events into a ListBox placed on a tab page, one time-stamped line per event.
' The constructor builds the list first and only then subscribes a handler to each Monitoring
' event, so no event can arrive before there is a list to write to. Every handler passes its event
' time and its own name to Dump. Dump formats the line and hands it to DumpInternal through the
' list's Invoke, so the ListBox is changed only on the thread that owns it. Event payloads such as
' packets, indexes and pipe handles are not written out.
Imports Interop.hhdusbmcLib
Public Class Listener
    Private monitor As Monitoring
    ''' <summary>
    ''' Hosts the log list; its size at the moment CreateList runs fixes the list's size.
    ''' </summary>
    Private page As TabPage
    ''' <summary>
    ''' Public so other code can reach the log list; it stays Nothing until CreateList runs, which
    ''' the constructor does before any subscription.
    ''' </summary>
    Public list As ListBox
    ''' <summary>
    ''' Guard that keeps CreateList from adding a second ListBox to the page if it is called again.
    ''' </summary>
    Private created_list As Boolean
    ''' <summary>
    ''' Control.Invoke takes a Delegate, so this type wraps DumpInternal; its single String
    ''' parameter receives the formatted line from Invoke's argument list.
    ''' </summary>
    Public Delegate Sub DumpDelegate(ByVal str As String)
    Public Sub New(ByVal page As TabPage, ByVal monitor As Monitoring)
        Me.page = page
        Me.monitor = monitor
        ' Must come before the AddHandler calls: Dump writes to list, and an event raised right
        ' after subscribing would otherwise find no list.
        CreateList()
        ' Each monitor event goes to the handler of the same name below.
        AddHandler monitor.OnGetCurrentFrameNumber, AddressOf monitor_OnGetCurrentFrameNumber
        AddHandler monitor.OnSetFrameLength, AddressOf monitor_OnSetFrameLength
        AddHandler monitor.OnGetFrameLength, AddressOf monitor_OnGetFrameLength
        AddHandler monitor.OnReleaseFrameLengthControl, AddressOf monitor_OnReleaseFrameLengthControl
        AddHandler monitor.OnTakeFrameLengthControl, AddressOf monitor_OnTakeFrameLengthControl
        AddHandler monitor.OnGetInterface, AddressOf monitor_OnGetInterface
        AddHandler monitor.OnClassOther, AddressOf monitor_OnClassOther
        AddHandler monitor.OnClassEndpoint, AddressOf monitor_OnClassEndpoint
        AddHandler monitor.OnClassInterface, AddressOf monitor_OnClassInterface
        AddHandler monitor.OnClassDevice, AddressOf monitor_OnClassDevice
        AddHandler monitor.OnVendorOther, AddressOf monitor_OnVendorOther
        AddHandler monitor.OnVendorEndpoint, AddressOf monitor_OnVendorEndpoint
        AddHandler monitor.OnVendorInterface, AddressOf monitor_OnVendorInterface
        AddHandler monitor.OnVendorDevice, AddressOf monitor_OnVendorDevice
        AddHandler monitor.OnClearFeatureToOther, AddressOf monitor_OnClearFeatureToOther
        AddHandler monitor.OnClearFeatureToEndpoint, AddressOf monitor_OnClearFeatureToEndpoint
        AddHandler monitor.OnClearFeatureToInterface, AddressOf monitor_OnClearFeatureToInterface
        AddHandler monitor.OnClearFeatureToDevice, AddressOf monitor_OnClearFeatureToDevice
        AddHandler monitor.OnSetFeatureToOther, AddressOf monitor_OnSetFeatureToOther
        AddHandler monitor.OnSetFeatureToEndpoint, AddressOf monitor_OnSetFeatureToEndpoint
        AddHandler monitor.OnSetFeatureToInterface, AddressOf monitor_OnSetFeatureToInterface
        AddHandler monitor.OnSetFeatureToDevice, AddressOf monitor_OnSetFeatureToDevice
        AddHandler monitor.OnGetStatusFromOther, AddressOf monitor_OnGetStatusFromOther
        AddHandler monitor.OnGetStatusFromInterface, AddressOf monitor_OnGetStatusFromInterface
        AddHandler monitor.OnGetStatusFromEndpoint, AddressOf monitor_OnGetStatusFromEndpoint
        AddHandler monitor.OnGetStatusFromDevice, AddressOf monitor_OnGetStatusFromDevice
        AddHandler monitor.OnResetPipe, AddressOf monitor_OnResetPipe
        AddHandler monitor.OnAbortPipe, AddressOf monitor_OnAbortPipe
        AddHandler monitor.OnSelectInterface, AddressOf monitor_OnSelectInterface
        AddHandler monitor.OnSelectConfiguration, AddressOf monitor_OnSelectConfiguration
        AddHandler monitor.OnControlTransfer, AddressOf monitor_OnControlTransfer
        AddHandler monitor.OnIsochTransfer, AddressOf monitor_OnIsochTransfer
        AddHandler monitor.OnGetConfiguration, AddressOf monitor_OnGetConfiguration
        AddHandler monitor.OnBulkOrInterruptTransfer, AddressOf monitor_OnBulkOrInterruptTransfer
        AddHandler monitor.OnSetDescriptorToInterface, AddressOf monitor_OnSetDescriptorToInterface
        AddHandler monitor.OnSetDescriptorToEndpoint, AddressOf monitor_OnSetDescriptorToEndpoint
        AddHandler monitor.OnSetDescriptorToDevice, AddressOf monitor_OnSetDescriptorToDevice
        AddHandler monitor.OnGetDescriptorFromInterface, AddressOf monitor_OnGetDescriptorFromInterface
        AddHandler monitor.OnGetDescriptorFromEndpoint, AddressOf monitor_OnGetDescriptorFromEndpoint
        AddHandler monitor.OnGetDescriptorFromDevice, AddressOf monitor_OnGetDescriptorFromDevice
        AddHandler monitor.OnQueryInterface, AddressOf monitor_OnQueryInterface
        AddHandler monitor.OnQueryText, AddressOf monitor_OnQueryText
        AddHandler monitor.OnQueryID, AddressOf monitor_OnQueryID
        AddHandler monitor.OnSurpriseRemoval, AddressOf monitor_OnSurpriseRemoval
        AddHandler monitor.OnUrb, AddressOf monitor_OnUrb
        AddHandler monitor.OnPacketDown, AddressOf monitor_OnPacketDown
        AddHandler monitor.OnPacketUp, AddressOf monitor_OnPacketUp
        AddHandler monitor.OnConnection, AddressOf monitor_OnConnection
    End Sub
    ''' <summary>
    ''' Runs on the list's owning thread via Dump. Items.Add returns the index where the line
    ''' landed, and selecting that index highlights the newest line and scrolls it into view. With
    ''' the default unsorted list, that index is the last one.
    ''' </summary>
    Private Sub [DumpInternal](ByVal str As String)
        list.SelectedIndex = list.Items.Add(str)
    End Sub
    ''' <summary>
    ''' Shared by all handlers. ToLocalTime converts a UTC time to local, leaves a Local one
    ''' unchanged and treats an Unspecified one as UTC. The format gives month/day/year and a
    ''' 24-hour clock with six fractional digits, truncated rather than rounded: 13:05:09.1234567
    ''' prints as 13:05:09.123456, followed by "| " and the event name. The / and : separators
    ''' follow the current culture.
    ''' </summary>
    Private Sub [Dump](ByVal time As Date, ByVal text As String)
        Dim str As String
        str = (time.ToLocalTime().ToString("MM/dd/yyyy HH:mm:ss.ffffff") + "| ") + text
        ' Invoke runs DumpInternal on the thread that created the list's handle and waits for it
        ' to return, so handlers may be called from any thread; the list's handle must already
        ' exist.
        list.Invoke(New DumpDelegate(AddressOf DumpInternal), str)
    End Sub
    ''' <summary>
    ''' Sizes the list once from the page's current size. For a 400 by 300 page it sits at (2, 4)
    ''' and measures 396 by 295, leaving 2 pixels at each side, 4 at the top and 1 at the bottom. No
    ''' Anchor or Dock is set, so a later resize of the page does not change it.
    ''' </summary>
    Private Sub [CreateList]()
        If Not created_list Then
            list = New ListBox()
            ' Keeps the height exactly as computed instead of trimming it to a whole number of
            ' rows.
            list.IntegralHeight = False
            list.SelectionMode = SelectionMode.One
            ' Added to the page first; its location and size are then set on the already parented
            ' control.
            page.Controls.Add(list)
            list.Location = New System.Drawing.Point(2, 4)
            list.Width = (page.Width - 4)
            list.Height = (page.Height - 5)
            created_list = True
        End If
    End Sub
    ''' <summary>
    ''' This handler and each one below log only the event time and the event's name; packet bytes
    ''' and decoded fields such as FrameNumber are not read.
    ''' </summary>
    Private Sub [monitor_OnGetCurrentFrameNumber](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FrameNumber] As UInteger)
        [Dump]([time], "OnGetCurrentFrameNumber")
    End Sub
    Private Sub [monitor_OnSetFrameLength](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FrameLengthDelta] As Integer)
        [Dump]([time], "OnSetFrameLength")
    End Sub
    Private Sub [monitor_OnGetFrameLength](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FrameLength] As UInteger, ByVal [FrameNumber] As UInteger)
        [Dump]([time], "OnGetFrameLength")
    End Sub
    Private Sub [monitor_OnReleaseFrameLengthControl](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Interface] As UInt16)
        [Dump]([time], "OnReleaseFrameLengthControl")
    End Sub
    Private Sub [monitor_OnTakeFrameLengthControl](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Interface] As UInt16)
        [Dump]([time], "OnTakeFrameLengthControl")
    End Sub
    Private Sub [monitor_OnGetInterface](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Interface] As UInt16)
        [Dump]([time], "OnGetInterface")
    End Sub
    ''' <summary>
    ''' The class and vendor request handlers receive reserved request type bits, the request code,
    ''' a value and, for endpoint and interface targets, an index. None of these reach the log, so
    ''' two requests of the same kind print identical text apart from the time.
    ''' </summary>
    Private Sub [monitor_OnClassOther](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [RequestTypeReservedBits] As Byte, ByVal [Request] As Byte, ByVal [Value] As UInt16)
        [Dump]([time], "OnClassOther")
    End Sub
    Private Sub [monitor_OnClassEndpoint](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [RequestTypeReservedBits] As Byte, ByVal [Request] As Byte, ByVal [Value] As UInt16, ByVal [Index] As UInt16)
        [Dump]([time], "OnClassEndpoint")
    End Sub
    Private Sub [monitor_OnClassInterface](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [RequestTypeReservedBits] As Byte, ByVal [Request] As Byte, ByVal [Value] As UInt16, ByVal [Index] As UInt16)
        [Dump]([time], "OnClassInterface")
    End Sub
    Private Sub [monitor_OnClassDevice](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [RequestTypeReservedBits] As Byte, ByVal [Request] As Byte, ByVal [Value] As UInt16)
        [Dump]([time], "OnClassDevice")
    End Sub
    Private Sub [monitor_OnVendorOther](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [RequestTypeReservedBits] As Byte, ByVal [Request] As Byte, ByVal [Value] As UInt16)
        [Dump]([time], "OnVendorOther")
    End Sub
    Private Sub [monitor_OnVendorEndpoint](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [RequestTypeReservedBits] As Byte, ByVal [Request] As Byte, ByVal [Value] As UInt16, ByVal [Index] As UInt16)
        [Dump]([time], "OnVendorEndpoint")
    End Sub
    Private Sub [monitor_OnVendorInterface](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [RequestTypeReservedBits] As Byte, ByVal [Request] As Byte, ByVal [Value] As UInt16, ByVal [Index] As UInt16)
        [Dump]([time], "OnVendorInterface")
    End Sub
    Private Sub [monitor_OnVendorDevice](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [RequestTypeReservedBits] As Byte, ByVal [Request] As Byte, ByVal [Value] As UInt16)
        [Dump]([time], "OnVendorDevice")
    End Sub
    ''' <summary>
    ''' FeatureSelector and Index are ignored, so set and clear entries name only the target kind,
    ''' not which feature or which endpoint or interface.
    ''' </summary>
    Private Sub [monitor_OnClearFeatureToOther](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FeatureSelector] As UInt16)
        [Dump]([time], "OnClearFeatureToOther")
    End Sub
    Private Sub [monitor_OnClearFeatureToEndpoint](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FeatureSelector] As UInt16, ByVal [Index] As UInt16)
        [Dump]([time], "OnClearFeatureToEndpoint")
    End Sub
    Private Sub [monitor_OnClearFeatureToInterface](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FeatureSelector] As UInt16, ByVal [Index] As UInt16)
        [Dump]([time], "OnClearFeatureToInterface")
    End Sub
    Private Sub [monitor_OnClearFeatureToDevice](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FeatureSelector] As UInt16)
        [Dump]([time], "OnClearFeatureToDevice")
    End Sub
    Private Sub [monitor_OnSetFeatureToOther](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FeatureSelector] As UInt16)
        [Dump]([time], "OnSetFeatureToOther")
    End Sub
    Private Sub [monitor_OnSetFeatureToEndpoint](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FeatureSelector] As UInt16, ByVal [Index] As UInt16)
        [Dump]([time], "OnSetFeatureToEndpoint")
    End Sub
    Private Sub [monitor_OnSetFeatureToInterface](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FeatureSelector] As UInt16, ByVal [Index] As UInt16)
        [Dump]([time], "OnSetFeatureToInterface")
    End Sub
    Private Sub [monitor_OnSetFeatureToDevice](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [FeatureSelector] As UInt16)
        [Dump]([time], "OnSetFeatureToDevice")
    End Sub
    ''' <summary>
    ''' Status events for device and other targets carry only the packet; the interface and endpoint
    ''' ones add an Index that is not logged.
    ''' </summary>
    Private Sub [monitor_OnGetStatusFromOther](ByVal [time] As Date, ByVal [packet] As System.Array)
        [Dump]([time], "OnGetStatusFromOther")
    End Sub
    Private Sub [monitor_OnGetStatusFromInterface](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Index] As UInt16)
        [Dump]([time], "OnGetStatusFromInterface")
    End Sub
    Private Sub [monitor_OnGetStatusFromEndpoint](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Index] As UInt16)
        [Dump]([time], "OnGetStatusFromEndpoint")
    End Sub
    Private Sub [monitor_OnGetStatusFromDevice](ByVal [time] As Date, ByVal [packet] As System.Array)
        [Dump]([time], "OnGetStatusFromDevice")
    End Sub
    ''' <summary>
    ''' PipeHandle is a 64-bit value that is not printed, so reset and abort entries for different
    ''' pipes cannot be told apart in the log.
    ''' </summary>
    Private Sub [monitor_OnResetPipe](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [PipeHandle] As ULong)
        [Dump]([time], "OnResetPipe")
    End Sub
    Private Sub [monitor_OnAbortPipe](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [PipeHandle] As ULong)
        [Dump]([time], "OnAbortPipe")
    End Sub
    ''' <summary>
    ''' InterfaceNumber and AlternateSetting are dropped, so every interface selection logs the same
    ''' text apart from the time.
    ''' </summary>
    Private Sub [monitor_OnSelectInterface](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [InterfaceNumber] As UInteger, ByVal [AlternateSetting] As Byte)
        [Dump]([time], "OnSelectInterface")
    End Sub
    Private Sub [monitor_OnSelectConfiguration](ByVal [time] As Date, ByVal [packet] As System.Array)
        [Dump]([time], "OnSelectConfiguration")
    End Sub
    ''' <summary>
    ''' nPayloadOffset and nPayloadSize are not applied to packet here; the entry shows only the
    ''' event name.
    ''' </summary>
    Private Sub [monitor_OnControlTransfer](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [nPayloadOffset] As UInteger, ByVal [nPayloadSize] As UInteger)
        [Dump]([time], "OnControlTransfer")
    End Sub
    ''' <summary>
    ''' The transfer flags, start frame, packet count and error count are all ignored, so
    ''' isochronous entries with errors look the same as those without.
    ''' </summary>
    Private Sub [monitor_OnIsochTransfer](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [nTransferFlags] As UInteger, ByVal [StartFrame] As UInteger, ByVal [NumberOfPackets] As UInteger, ByVal [ErrorCount] As UInteger)
        [Dump]([time], "OnIsochTransfer")
    End Sub
    Private Sub [monitor_OnGetConfiguration](ByVal [time] As Date, ByVal [packet] As System.Array)
        [Dump]([time], "OnGetConfiguration")
    End Sub
    Private Sub [monitor_OnBulkOrInterruptTransfer](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [PayloadOffset] As UInteger, ByVal [PayloadSize] As UInteger)
        [Dump]([time], "OnBulkOrInterruptTransfer")
    End Sub
    ''' <summary>
    ''' The descriptor handlers, set and get, receive Index, DescriptorType and LanguageId; none are
    ''' logged.
    ''' </summary>
    Private Sub [monitor_OnSetDescriptorToInterface](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Index] As Byte, ByVal [DescriptorType] As Byte, ByVal [LanguageId] As UInt16)
        [Dump]([time], "OnSetDescriptorToInterface")
    End Sub
    Private Sub [monitor_OnSetDescriptorToEndpoint](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Index] As Byte, ByVal [DescriptorType] As Byte, ByVal [LanguageId] As UInt16)
        [Dump]([time], "OnSetDescriptorToEndpoint")
    End Sub
    Private Sub [monitor_OnSetDescriptorToDevice](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Index] As Byte, ByVal [DescriptorType] As Byte, ByVal [LanguageId] As UInt16)
        [Dump]([time], "OnSetDescriptorToDevice")
    End Sub
    Private Sub [monitor_OnGetDescriptorFromInterface](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Index] As Byte, ByVal [DescriptorType] As Byte, ByVal [LanguageId] As UInt16)
        [Dump]([time], "OnGetDescriptorFromInterface")
    End Sub
    Private Sub [monitor_OnGetDescriptorFromEndpoint](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Index] As Byte, ByVal [DescriptorType] As Byte, ByVal [LanguageId] As UInt16)
        [Dump]([time], "OnGetDescriptorFromEndpoint")
    End Sub
    Private Sub [monitor_OnGetDescriptorFromDevice](ByVal [time] As Date, ByVal [packet] As System.Array, ByVal [Index] As Byte, ByVal [DescriptorType] As Byte, ByVal [LanguageId] As UInt16)
        [Dump]([time], "OnGetDescriptorFromDevice")
    End Sub
    ''' <summary>
    ''' These four events supply only a time, so the logged name is all their entries carry.
    ''' </summary>
    Private Sub [monitor_OnQueryInterface](ByVal [time] As Date)
        [Dump]([time], "OnQueryInterface")
    End Sub
    Private Sub [monitor_OnQueryText](ByVal [time] As Date)
        [Dump]([time], "OnQueryText")
    End Sub
    Private Sub [monitor_OnQueryID](ByVal [time] As Date)
        [Dump]([time], "OnQueryID")
    End Sub
    Private Sub [monitor_OnSurpriseRemoval](ByVal [time] As Date)
        [Dump]([time], "OnSurpriseRemoval")
    End Sub
    ''' <summary>
    ''' The array argument of OnUrb and of the two packet events is not written out.
    ''' </summary>
    Private Sub [monitor_OnUrb](ByVal [time] As Date, ByVal [array] As System.Array)
        [Dump]([time], "OnUrb")
    End Sub
    Private Sub [monitor_OnPacketDown](ByVal [time] As Date, ByVal [array] As System.Array)
        [Dump]([time], "OnPacketDown")
    End Sub
    Private Sub [monitor_OnPacketUp](ByVal [time] As Date, ByVal [array] As System.Array)
        [Dump]([time], "OnPacketUp")
    End Sub
    ''' <summary>
    ''' Neither the connection state cs nor Name is included, so entries for different states or
    ''' names print the same text apart from the time.
    ''' </summary>
    Private Sub [monitor_OnConnection](ByVal [time] As Date, ByVal [cs] As ConnectionState, ByVal [Name] As System.String)
        [Dump]([time], "OnConnection")
    End Sub
End Class
