Imports System.Net.NetworkInformation
Imports System.Threading
Imports SharpPcap
Imports PacketDotNet
Imports System.Net
Public Class APIgmpProuterProcess

#Region "GlobalDataStructure"
    ' ########################################## DATA ##########################################
    Public Structure RouterControlStructure
        Public Message As String                                               ' Reports Router Status
        Public RouterStopRequest As Boolean                                    ' if TRUE requests the router process to stop
        Public RouterIsRunning As Boolean                                      ' reports the status of the Router Process
        Public IsIpTvInterfaceCapturing As Boolean                             ' reports the status of the IPTV interface capturing process
        Public LogActive As Boolean                                            ' If True after each incoming/outgoing packet APIgmpProuter will write logs to file
        Public LogFolderName As String                                         ' writes log files into this folder

        Public InsideCriticalBlock As Mutex                                    ' used for bracketing segments interacting with the Network Layers
    End Structure
    ''' <summary>
    ''' RouterControl is a Structure field, so its members are set in place. A copy in a variable
    ''' would not pass changes back.
    ''' </summary>
    Public RouterControl As RouterControlStructure

    Public Structure RouterStatusStructure
        Public PacketReceivedIpTv As ULong                                     ' number of packets seen on the IpTv interface
        Public PacketReceivedLan0 As ULong                                     ' number of packets seen on the Lan0 interface
        Public PacketSentIpTv As ULong                                         ' number of packets sent by the router to the IpTv interface
        Public PacketSentLan0 As ULong                                         ' number of packets sent by the router to the Lan0 interface
        Public PacketSentUdpLan0 As ULong                                      ' number of packets sent by the router to the Lan0 interface which are UDP from the 'Multicast Group'
        Public ByteSentUdpLan0 As ULong                                        ' number of bytes sent by the router to the Lan0 interface which belong to UDP from the 'Multicast Group'
        Public BytePerSecSentUdpLan0 As Double                                 ' ByteSentUdpLan0 per second (measured over the history window, not average since the beginning)
        Public PacketQueryRequest As ULong                                     ' number of packets containing IGMP Query processed by the router
        Public PacketJoinRequest As ULong                                      ' number of packets containing IGMP Join processed by the router
        Public PacketLeaveRequest As ULong                                     ' number of packets containing IGMP Leave processed by the router
        Public PacketDropped As ULong                                          ' number of packets not processed by the router
        Public ClientLostRequest As ULong                                      ' number of past Clients requests which expired without receiving a refresh
        Public RouterStartTime As DateTime                                     ' when did the router start
        Public MembershipTimeout As Integer                                    ' timer after which each connection request lacking refresh by IGMP Membership Report gets automatically disconnected
        Public RouterRestartTimeout As Integer                                 ' timer after which if the Router does not receive a new IGMP Query restart
        Public LastIGMPQueryTime As DateTime                                   ' when did we receive the last IGMP Query
        Public GroupAddressRouted As String                                    ' network address of the MulticastGroup Routing range (initially defined using .config file; in string format)
        Public GroupAddressMaskRouted As String                                ' network mask of the MulticastGroup Routing range (initially defined using .config file; in string format)
        Public GroupAddressRoutedIP As IPAddress                               ' same as above (in IPAddress format)
        Public GroupAddressMaskRoutedIP As IPAddress                           ' same as above (in IPAddress format)
        Public GroupAddressMask As ULong
        Public InterfaceIpTvDescription As String                              ' device selected as IpTv interface (stored by .config file as string)
        Public InterfaceLan0Description As String                             ' device selected as Lan0 interface (stored by .config file as string)
        Public InterfaceIpTv As ICaptureDevice                                 ' Objet containing the data and the method to handle the IpTv device
        Public InterfaceLan0 As ICaptureDevice                                 ' Objet containing the data and the method to handle the Lan0 device
        Public InterfaceIpTvFilterRequested As String                          ' Keeps track of current requested IpTv interface capture mode (which BPF filter should be enabled)
        Public IPAddressIpTv As IPAddress                                      ' IpTv IP address
        Public IPAddressStringIpTv As String                                   ' IpTv IP address (string)
        Public HWAddressIpTv As PhysicalAddress                                ' IpTv Hardware address
        Public HWAddressStringIpTv As String                                   ' IpTv Hardware address (string
        Public IPAddressLan0 As IPAddress                                      ' Lan0 IP address
        Public IPAddressStringLan0 As String                                   ' Lan0 IP address (string)
        Public HWAddressLan0 As PhysicalAddress                                ' Lan0 Hardware address
        Public HWAddressStringLan0 As String                                   ' Lan0 Hardware address (string
        Public SubscribedMulticastGroups As Collections.Specialized.NameValueCollection      ' contains a list of Groups (and Client) subscribed on LAN0 (both IP addresses)
        ''' <summary>
        ''' The value is the tick count, optionally followed by " SelfRemoved" or " Expired". A new
        ''' Membership Report overwrites it with fresh ticks, which clears the flag. Entries are
        ''' only overwritten, never removed.
        ''' </summary>
        Public ClientSubscriptionsTime As Collections.Specialized.NameValueCollection        ' when did a client send a subscription request or its last renewal (key is "Group->Client" and its associate value is DateTime Ticks)
    End Structure
    ''' <summary>
    ''' Same value semantics as RouterControl: assign members directly, not through a copy.
    ''' </summary>
    Public RouterStatus As RouterStatusStructure                                     ' contains all information relative to the router in normal operations

    ' log file
    Private ApIgmpProxyLog As New DORLAFENLogFile
    Private LastMembershipTimeoutCheckTime As DateTime                               ' last time we checked and purged expired Membership requests
    ''' <summary>
    ''' Starts at 0; the first Id sent is 1.
    ''' </summary>
    Private PacketIdentification As UInt16                                           ' every IP packet has an ID which unicity is relative to the current transmission, value 1..65534
    Private Const HistorySize As Integer = 15                                        ' used for Rate calculations
    Private SentUdpLan0HistoryByte(HistorySize - 1) As ULong                         ' array used for bandwidth usage measures: 15 numbers will be enough for the current purpose :-)
    Private SentUdpLan0HistoryTime(HistorySize - 1) As DateTime                      ' array used for bandwidth usage measures: associate time to above
    Private HistoryPointer As Integer                                                ' index used for bandwidth usage measures
    Private GlobalReadTimeoutMilliseconds As Integer = 1000                          ' read timeout used when opening the capture devices
    Private LogCriticalBlock As New Mutex                                            ' used for bracketing log section in order to avoid file corruption
    Private IdentificationLock As New Object                                         ' used for bracketing the PacketIdentification update, which both capture threads make
#End Region

    Public Sub New()
        RouterControl.LogFolderName = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        RouterControl.Message = "Not Running"
        RouterControl.RouterStopRequest = False
        RouterControl.RouterIsRunning = False
        RouterControl.IsIpTvInterfaceCapturing = False
        RouterControl.LogActive = False
        ' Matches the filter StartRouter opens with, so the first filter comparison does not
        ' reopen the device.
        RouterStatus.InterfaceIpTvFilterRequested = "igmp"
        RouterControl.InsideCriticalBlock = New Mutex
        ' Seconds. Cleanup runs every half of this.
        RouterStatus.MembershipTimeout = 60
        ' Seconds without a Membership Query before both interfaces are restarted.
        RouterStatus.RouterRestartTimeout = 1800
        RouterStatus.LastIGMPQueryTime = Now
        LastMembershipTimeoutCheckTime = Now
        RouterStatus.SubscribedMulticastGroups = New Collections.Specialized.NameValueCollection
        RouterStatus.ClientSubscriptionsTime = New Collections.Specialized.NameValueCollection
        For index As Integer = 0 To HistorySize - 1
            ' Seeding the times makes the first rate figures measure from construction.
            SentUdpLan0HistoryTime(index) = Now
        Next
    End Sub

    ' main router loop
    Public Sub StartRouter()

        ' set init conditions
        RouterControl.RouterIsRunning = True
        RouterStatus.RouterStartTime = Now
        ' Restarting the query timer here keeps a stale value from forcing an immediate restart.
        RouterStatus.LastIGMPQueryTime = Now
        MyLogStringLN("Router Started")
        RouterControl.Message = "Router Started"

        ' Find and Identify the given devices
        If FindRouterInterfaces() < 2 Then
            ' FindRouterInterfaces returns the device count, or 0 when either interface is
            ' missing. Anything below 2 is treated as failure.
            MyLogStringLN("Error opening network interfaces, router cannot start")
            RouterControl.Message = "Error opening network interfaces, router cannot start"
            RouterControl.RouterIsRunning = False
            Exit Sub
        End If

        ' open the interfaces and start listening (both interfaces start capturing igmp only, the IpTv filter is later widened to the subscribed groups)
        StartIpTvCapturing("igmp")
        ' From here on both packet handlers run on the capture threads, concurrently with this
        ' loop. The subscription collections are touched only between CriticalBlockEnter and
        ' CriticalBlockExit.
        StartLan0Capturing()

        ' StartRouter blocks its caller until RouterStopRequest is seen.
        While True

            ' With the sleep below, a loop turn takes about one second. The bandwidth history
            ' assumes this pace, and a stop request is noticed within about that time.
            Threading.Thread.Sleep(500)

            ' update some global variables
            RouterControl.Message = "Running since " & GetRouterUpTime() & " time"

            ' RouterStopRequest is set by a background thread calling the StopRouter() procedure
            ' if TRUE we terminate graceously and exit
            If RouterControl.RouterStopRequest Then
                ' Cleared so that a later StartRouter on this instance does not leave its loop at
                ' once.
                RouterControl.RouterStopRequest = False
                Exit While
            End If

            Threading.Thread.Sleep(500)

            ' is it time to remove expired Multicast relay requests from Upper Layers ?
            If Now.Subtract(LastMembershipTimeoutCheckTime).TotalSeconds > RouterStatus.MembershipTimeout / 2 Then

                ' yes ... let'cleanup
                LastMembershipTimeoutCheckTime = Now
                ' With the default 60 s timeout this runs about every 30 s. An unrefreshed client
                ' is flagged at the first pass after 60 s, unless an earlier group removal ends
                ' that pass.
                RemovedExpiredMemberships()

            End If

            ' have we been listening too much without receiving an IGMP Query ?
            If Now.Subtract(RouterStatus.LastIGMPQueryTime).TotalSeconds > RouterStatus.RouterRestartTimeout Then

                ' yes something is wrong and we should reset the router
                RouterControl.Message = "Resetting Router ..."

                ' write to the log file
                MyLogStringLN("Error: No IGMP Packets received on IpTv interface since " & RouterStatus.LastIGMPQueryTime.ToString("yyyy-MM-dd HH:mm:ss"))
                MyLogStringLN("Error: Restarting Router ...")

                ' stops both interfaces (Lan0 and IpTv)
                StopLan0Capturing()
                StopIpTvCapturing()

                ' wait a sec
                Threading.Thread.Sleep(1000)

                ' ok start capturing again
                StartLan0Capturing()
                ' Restarting with "igmp" drops the group part of the filter.
                ' InterfaceIpTvFilterRequested still holds the subscribed groups, and the
                ' comparison just below reapplies it in this same loop turn.
                StartIpTvCapturing("igmp")

                ' write to the log file
                MyLogStringLN("Info : Router Restart Complete.")

                ' need to do this otherwise at next loop it surely resets again
                RouterStatus.LastIGMPQueryTime = Now

            End If

            ' check if we need to change the IpTv interface filtering mode. If so, restart capturing from IpTv interface with the new filtering mode
            If RouterStatus.InterfaceIpTv.Filter <> RouterStatus.InterfaceIpTvFilterRequested Then StartIpTvCapturing(RouterStatus.InterfaceIpTvFilterRequested)

            ' estimate bandwidth usage on Lan0 (outgoing traffic
            HistoryPointer = (HistoryPointer + 1) Mod HistorySize
            ' HistoryPointer was advanced just above, so after this write the next slot still
            ' holds the oldest sample, which the rate below is measured against.
            SentUdpLan0HistoryByte(HistoryPointer) = RouterStatus.ByteSentUdpLan0
            SentUdpLan0HistoryTime(HistoryPointer) = Now
            ' The oldest sample sits in the slot after HistoryPointer, so the rate spans the last
            ' 14 loop turns, about 14 seconds. Example: 1,400,000 more bytes over 14,000 ms gives
            ' 1,400,000 * 1000 / 14000 = 100,000 bytes per second.
            RouterStatus.BytePerSecSentUdpLan0 = ((SentUdpLan0HistoryByte(HistoryPointer) - SentUdpLan0HistoryByte((HistoryPointer + 1) Mod HistorySize)) * 1000.0) / SentUdpLan0HistoryTime(HistoryPointer).Subtract(SentUdpLan0HistoryTime((HistoryPointer + 1) Mod HistorySize)).TotalMilliseconds

        End While

        ' stops both interfaces (Lan0 and IpTv)
        StopLan0Capturing()
        StopIpTvCapturing()

        ' log
        MyLogStringLN("Router Stopped")
        RouterControl.Message = "Not Running"
        RouterControl.RouterIsRunning = False
        MyLogFlush()

    End Sub

    Public Sub StopRouter()

        MyLogStringLN("Trying to stop Router")
        RouterControl.Message = "Trying to stop Router"

        ' When the router is not running only the message changes.
        If RouterControl.RouterIsRunning = True Then

            ' this will cause the main loop to terminate
            RouterControl.RouterStopRequest = True

        End If

    End Sub

    ' retrieve string with How long App has been running
    Public Function GetRouterUpTime() As String
        Dim StrippedList As String
        StrippedList = Now.Subtract(RouterStatus.RouterStartTime).ToString()
        ' TimeSpan text is "[d.]hh:mm:ss[.fffffff]". Keeping two characters after the last colon
        ' drops the fraction, so "01:02:03.4567890" becomes "01:02:03".
        Return StrippedList.Substring(0, StrippedList.LastIndexOf(":") + 3)
    End Function


    ' This procedure takes the information about the network interfaces from the .config file, searches the computer found devices to check whether they are available and properly configured. It will retrieve IP addresses and HW addresses for both Lan0 and IpTv interfaces. If one of the two interfaces cannot be found it will return 0
    Private Function FindRouterInterfaces() As Integer

        ' Retrieve the device list
        Dim allDevices As CaptureDeviceList = CaptureDeviceList.Instance

        ' If no devices were found return
        If allDevices.Count < 1 Then Return allDevices.Count

        Dim CurrentDescription As String


        Try
            ' Read the input from the config file for IpTv interface (which is a string of numbers and names separated by 'blank' chars); and retrieve the two addresses strings
            CurrentDescription = RouterStatus.InterfaceIpTvDescription.Replace("  ", " ")
            ' Repeats until only single blanks remain, so Split yields no empty tokens between fields.
            Do While CurrentDescription.Contains("  ")
                CurrentDescription = CurrentDescription.Replace("  ", " ")
            Loop
            Dim temp As String() = CurrentDescription.Split(New [Char]() {" "c})

            ' and convert it to IpAddress and PhysicalAddress format in order to use both
            RouterStatus.IPAddressStringIpTv = temp(0)
            ' The description must start with an IPv4 address and a hardware address. Parse throws on
            ' a malformed address, and with a single token temp(1) fails; the Catch below returns 0.
            RouterStatus.IPAddressIpTv = IPAddress.Parse(RouterStatus.IPAddressStringIpTv)
            RouterStatus.HWAddressStringIpTv = temp(1).ToUpper
            ' PhysicalAddress.Parse accepts dash separated or plain hex digits, hence colons are
            ' turned into dashes.
            RouterStatus.HWAddressIpTv = PhysicalAddress.Parse(RouterStatus.HWAddressStringIpTv.Replace(":", "-"))


            ' Read the input from the config file for Lan0 interface (which is a string of numbers and names separated by 'blank' chars); and retrieve the two addresses strings
            CurrentDescription = RouterStatus.InterfaceLan0Description.Replace("  ", " ")
            Do While CurrentDescription.Contains("  ")
                CurrentDescription = CurrentDescription.Replace("  ", " ")
            Loop
            temp = CurrentDescription.Split(New [Char]() {" "c})

            ' and convert it to IpAddress and PhysicalAddress format in order to use both
            RouterStatus.IPAddressStringLan0 = temp(0)
            RouterStatus.IPAddressLan0 = IPAddress.Parse(RouterStatus.IPAddressStringLan0)
            RouterStatus.HWAddressStringLan0 = temp(1).ToUpper
            RouterStatus.HWAddressLan0 = PhysicalAddress.Parse(RouterStatus.HWAddressStringLan0.Replace(":", "-"))
        Catch ex As Exception
            ' A description that is not an IP and a hardware address, such as the combo's prompt,
            ' finds no interface.
            Return 0
        End Try


        ' now we compare the list of network interfaces present on the machine we're running this on ...
        For Each dev As ICaptureDevice In allDevices

            ' ... with the one we retrieved from the config File (trying to match both IP and HW addresses
            CurrentDescription = dev.ToString().ToUpper
            ' The upper-cased device text must contain the IP address and the hardware address as
            ' plain hex digits. If several devices match, the last one wins.
            If CurrentDescription.Contains(RouterStatus.IPAddressStringIpTv) And CurrentDescription.Contains(RouterStatus.HWAddressStringIpTv.Replace(":", "")) Then RouterStatus.InterfaceIpTv = dev
            If CurrentDescription.Contains(RouterStatus.IPAddressStringLan0) And CurrentDescription.Contains(RouterStatus.HWAddressStringLan0.Replace(":", "")) Then RouterStatus.InterfaceLan0 = dev

        Next

        ' if either of the two are Nothing we return 0, I will let other procedures to tackle the issue
        If IsNothing(RouterStatus.InterfaceLan0) Or IsNothing(RouterStatus.InterfaceIpTv) Then Return 0

        ' if everything worked fine we are happy :-)
        Return allDevices.Count

    End Function


    ' ###############################
    ' All procedures for Network Layer
    ' ###############################

    Private Sub StartLan0Capturing()
        RouterStatus.InterfaceLan0.Open(DeviceMode.Promiscuous, GlobalReadTimeoutMilliseconds)
        MyLogStringLN("Ok     : Lan0 interface opened")
        Thread.Sleep(10)
        ' Lan0 is always filtered to "igmp", so OnLan0PacketArrival gets only IGMP from the
        ' filter.
        RouterStatus.InterfaceLan0.Filter = "igmp"
        AddHandler RouterStatus.InterfaceLan0.OnPacketArrival, New PacketArrivalEventHandler(AddressOf OnLan0PacketArrival)
        Thread.Sleep(10)
        RouterStatus.InterfaceLan0.StartCapture()
        MyLogStringLN("Ok     : Lan0 interface capture started, filter=" & RouterStatus.InterfaceLan0.Filter)
    End Sub

    Private Sub StopLan0Capturing()
        ' A new delegate for the same method on this instance equals the one added, so this
        ' removes it.
        RemoveHandler RouterStatus.InterfaceLan0.OnPacketArrival, New PacketArrivalEventHandler(AddressOf OnLan0PacketArrival)
        Thread.Sleep(10)
        RouterStatus.InterfaceLan0.StopCapture()
        Thread.Sleep(10)
        MyLogStringLN("Ok     : Lan0 interface capture stopped")
        RouterStatus.InterfaceLan0.Close()
        MyLogStringLN("Ok     : Lan0 interface closed")

    End Sub

    Private Sub StartIpTvCapturing(ByVal IpTvInterfaceFilter As String)
        ' A filter change is a full close and reopen of the device. While it is closed,
        ' IsIpTvInterfaceCapturing is False and the Lan0 handler skips sending upward.
        If RouterControl.IsIpTvInterfaceCapturing = True Then
            StopIpTvCapturing()
            Threading.Thread.Sleep(10)
            MyLogStringLN("Ok     : IpTv interface capture filter changed to " & RouterStatus.InterfaceIpTv.Filter)
        Else
            MyLogStringLN("Ok     : IpTv interface capture started, filter=" & RouterStatus.InterfaceIpTv.Filter)
        End If
        RouterStatus.InterfaceIpTv.Open(DeviceMode.Promiscuous, GlobalReadTimeoutMilliseconds)
        MyLogStringLN("Ok     : IpTv interface opened")
        Threading.Thread.Sleep(10)
        RouterStatus.InterfaceIpTv.Filter = IpTvInterfaceFilter
        AddHandler RouterStatus.InterfaceIpTv.OnPacketArrival, New PacketArrivalEventHandler(AddressOf OnIpTvPacketArrival)
        Threading.Thread.Sleep(10)
        RouterStatus.InterfaceIpTv.StartCapture()
        ' Set only after StartCapture, so the Lan0 handler sends on IpTv only once the device is
        ' open again.
        RouterControl.IsIpTvInterfaceCapturing = True
    End Sub

    Private Sub StopIpTvCapturing()
        ' A second call does nothing, because the flag is cleared at the end.
        If RouterControl.IsIpTvInterfaceCapturing Then
            RemoveHandler RouterStatus.InterfaceIpTv.OnPacketArrival, New PacketArrivalEventHandler(AddressOf OnIpTvPacketArrival)
            Threading.Thread.Sleep(10)
            RouterStatus.InterfaceIpTv.StopCapture()
            Threading.Thread.Sleep(10)
            MyLogStringLN("Ok     : IpTv interface capture stopped")
            RouterStatus.InterfaceIpTv.Close()
            MyLogStringLN("Ok     : IpTv interface closed")
            RouterControl.IsIpTvInterfaceCapturing = False
        End If

    End Sub

    ''' <summary>
    ''' Relays Membership Queries and routed UDP from IpTv to Lan0; everything else is dropped.
    ''' </summary>
    Private Sub OnIpTvPacketArrival(ByVal sender As Object, ByVal e As CaptureEventArgs)
        Dim IPv4 As IPv4Packet
        Dim IGMPv2 As IGMPv2Packet
        Dim IgmpGroup, IgmpSourceIp As String
        RouterStatus.PacketReceivedIpTv = RouterStatus.PacketReceivedIpTv + 1

        Dim ReceivedPacket As Packet = Packet.ParsePacket(e.Packet.LinkLayerType, e.Packet.Data)
        Dim EthPacket As EthernetPacket = ReceivedPacket.Extract(Of EthernetPacket)()

        If EthPacket.Type = EthernetType.IPv4 Then

            ' Retrieve the Ethernet encapsulated IP Packet and relative information
            IPv4 = ReceivedPacket.Extract(Of IPv4Packet)()

            If IPv4.Protocol = ProtocolType.Igmp Then

                ' Retrieve the IP encapsulated IGMP Packet and relative information
                IGMPv2 = New IGMPv2Packet(IPv4.PayloadPacket.BytesSegment)
                IgmpGroup = IGMPv2.GroupAddress.ToString
                IgmpSourceIp = IPv4.SourceAddress.ToString

                ' ########################################## IGMP ##########################################
                ' we only expect one kind of packet on the IptV interface: an IGMP Query (Membership Query) which after being received will be forwarded to the upper layers via the Lan0 interface
                If IGMPv2.Type = IGMPMessageType.MembershipQuery Then

                    ' this is the 'normal case' we received an IGMP Query from IpTv and have to forward it to Lan0

                    ' increment statistic counters and save time when last Query was received
                    RouterStatus.PacketQueryRequest = RouterStatus.PacketQueryRequest + 1
                    ' Only Membership Queries on IpTv refresh this. StartRouter restarts both
                    ' interfaces when it grows older than RouterRestartTimeout.
                    RouterStatus.LastIGMPQueryTime = Now

                    ' we need to change IP address FROM the Router address (the incoming packer src address might be from another client)
                    IPv4.SourceAddress = RouterStatus.IPAddressLan0

                    ' we have to update identification number to make the checksum work
                    ' Source address and Id both lie in the IP header, which is covered by the
                    ' checksum recomputed next. The IGMP checksum covers only the IGMP message, so
                    ' it stays valid.
                    IPv4.Id = NextPacketIdentification()

                    ' Recalculate checksums
                    IPv4.UpdateIPChecksum()

                    ' we need to replace Mac addresses with Router addresses
                    EthPacket.SourceHardwareAddress = RouterStatus.HWAddressLan0
                    ' destination address need to stay the same SorceHwAddress is now PUBLIC !!!!

                    ' ready to send
                    RouterStatus.PacketSentLan0 = RouterStatus.PacketSentLan0 + 1 ' number of packets sent by the router to the Lan0 interface
                    RouterStatus.InterfaceLan0.SendPacket(EthPacket)

                    ' write to the log file
                    MyLogStringLN("Ok     : IPTV interface received an IGMP query")

                ElseIf IGMPv2.Type = IGMPMessageType.MembershipReportIGMPv2 Then

                    ' a Membership Report seen on the IpTv interface is not meant for us
                    ' just ignore and drop this IGMP packet
                    RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1 ' number of packets NOT to be processed or propagated by the router
                    MyLogStringLN("Ignored: MembershipReport Packet received on IpTv interface from " & IgmpSourceIp)


                ElseIf IGMPv2.Type = IGMPMessageType.LeaveGroup Then

                    ' this is a packet being currently removed from a group 
                    ' we just drop the packet
                    RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1 ' number of packets NOT to be processed or propagated by the router
                    MyLogStringLN("Ignored: LeaveGroup Packet received on IpTv interface from " & IgmpSourceIp)

                Else

                    'this is the case when is not Query (which is normal) it is not IGMP V2 which should be ignored
                    MyLogStringLN("Ignored: WRONG IGMP version (is it 3 ?) on IpTv interface from " & IgmpSourceIp & " for group " & IgmpGroup)

                End If

            ElseIf IPv4.Protocol = ProtocolType.Udp Then

                ' UDP traffic passes the IpTv filter only towards the subscribed groups: this is the multicast stream to be relayed to Lan0

                If IsAddressWithinRoutedMulticastRange(IPv4.DestinationAddress) Then

                    ' we need to propagate the packet since it is inside the MulticastGroup Routing range

                    ' number of packets sent by the router to the Lan0 interface
                    RouterStatus.PacketSentLan0 = RouterStatus.PacketSentLan0 + 1

                    ' statistics update (for periodic single line logging)
                    RouterStatus.PacketSentUdpLan0 = RouterStatus.PacketSentUdpLan0 + 1
                    ' Counts the whole captured frame, Ethernet header included.
                    RouterStatus.ByteSentUdpLan0 = RouterStatus.ByteSentUdpLan0 + ReceivedPacket.BytesSegment.Length

                    ' we leave the source addresses untouched, we only update the identification and checksum
                    ' we have to update identification number to make the checksum work
                    ' The UDP checksum covers the addresses, protocol and length but not the Id,
                    ' so changing the Id leaves it valid.
                    IPv4.Id = NextPacketIdentification()

                    ' Recalculate checksums
                    IPv4.UpdateIPChecksum()

                    ' ready to send
                    RouterStatus.InterfaceLan0.SendPacket(EthPacket)

                Else

                    ' this should not happen.
                    ' it should have been already filtered by the BPF filter. however to avoid possible holes in the filter we drop and increment the counter if an address outside the routed range is received
                    RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1 ' number of packets NOT to be processed or propagated by the router
                    MyLogStringLN("Error: IP but non-UDP Packet received on IpTv interface")

                End If

            Else

                ' this is not an IGMP or UDP packet, it doesn't belong to our normal course of operations and deserves to be dropped and logged
                RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1  ' number of packets NOT to be processed or propagated by the router
                MyLogStringLN("Error: Non IGMP and Non UDP Packet received on IpTv interface")

            End If

        Else

            ' this is not IP
            ' it should have been already filtered as per the BPF filter introduced on the Iptv device but just to be sure ...
            RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1  ' number of packets NOT to be processed or propagated by the router
            MyLogStringLN("Error: Non IP Packet received on IpTv interface")

        End If
    End Sub

    ''' <summary>
    ''' Forwards Membership Reports and LeaveGroup requests for routed groups to IpTv and maintains
    ''' the subscription lists.
    ''' </summary>
    Private Sub OnLan0PacketArrival(ByVal sender As Object, ByVal e As CaptureEventArgs)
        Dim IPv4 As IPv4Packet
        Dim IGMPv2 As IGMPv2Packet
        Dim IgmpGroup, IgmpSourceIp As String
        RouterStatus.PacketReceivedLan0 = RouterStatus.PacketReceivedLan0 + 1

        Dim ReceivedPacket As Packet = Packet.ParsePacket(e.Packet.LinkLayerType, e.Packet.Data)
        Dim EthPacket As EthernetPacket = ReceivedPacket.Extract(Of EthernetPacket)()

        If EthPacket.Type = EthernetType.IPv4 Then

            ' Retrieve the Ethernet encapsulated IP Packet and relative information
            IPv4 = ReceivedPacket.Extract(Of IPv4Packet)()

            If IPv4.Protocol = ProtocolType.Igmp Then

                ' Retrieve the IP encapsulated IGMP Packet and relative information
                IGMPv2 = New IGMPv2Packet(IPv4.PayloadPacket.BytesSegment)
                IgmpGroup = IGMPv2.GroupAddress.ToString
                IgmpSourceIp = IPv4.SourceAddress.ToString

                ' ########################################## IGMP ##########################################
                ' on the Lan0 interface we expect Membership Reports and LeaveGroup requests from the clients, which are forwarded upward via the IpTv interface
                If IGMPv2.Type = IGMPMessageType.MembershipQuery Then

                    ' this is rare: we received an IGMP Query from the Upper Layers side, we need to log it and drop it
                    RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1 ' number of packets NOT to be processed or propagated by the router
                    MyLogStringLN("Warning: MembershipQuery Packet received on Lan0 interface")

                ElseIf IGMPv2.Type = IGMPMessageType.MembershipReportIGMPv2 Then

                    ' this is when Lan0 is receiving a membership report from behind, we need to forward it upward, upward is the IpTv interface
                    If IsAddressWithinRoutedMulticastRange(IGMPv2.GroupAddress) Then

                        ' include Client and Group address in our Subscription lists, this is in order to build a new 'filter' which only lets UDP through towards the subscribed Groups
                        ' each Group entry holds a 3 digit counter of its Clients (e.g. #1 -> 001) followed by the Clients' IP addresses separated by blanks
                        ' the time of every subscription or renewal is stored per Group->Client pair, so that expired Clients can be removed periodically

                        RouterStatus.PacketJoinRequest = RouterStatus.PacketJoinRequest + 1
                        CriticalBlockEnter()
                        ' Both collections and the requested filter are changed inside one locked
                        ' step. So RemovedExpiredMemberships never sees a client in a group
                        ' without its time stamp.
                        If IsNothing(RouterStatus.SubscribedMulticastGroups(IgmpGroup)) Then
                            ' we have a Group no subscription seen yet on this group, lets record this as first client subscribing to it
                            RouterStatus.SubscribedMulticastGroups(IgmpGroup) = "001 " & IgmpSourceIp
                        ElseIf Not (RouterStatus.SubscribedMulticastGroups(IgmpGroup) & " ").Contains(" " & IgmpSourceIp & " ") Then
                            ' only if a new client gets really added we should increase the counter and record it appropriately
                            ' first extract how many Contributing clients to this group we already have
                            Dim StringPart As String = RouterStatus.SubscribedMulticastGroups(IgmpGroup).Substring(3)
                            Dim NumberPart As Integer = CInt(RouterStatus.SubscribedMulticastGroups(IgmpGroup).Substring(0, 3))
                            RouterStatus.SubscribedMulticastGroups(IgmpGroup) = (NumberPart + 1).ToString("000") & StringPart & " " & IgmpSourceIp
                        End If
                        ' record the time of this subscription or renewal (every single re-request changes the stamp's value)
                        RouterStatus.ClientSubscriptionsTime(IgmpGroup & "->" & IgmpSourceIp) = Now.Ticks.ToString
                        ' let's Adapt the IpTV Capture Mode
                        SetInterfaceIpTvFilterAndCaptureMode()
                        CriticalBlockExit()

                        ' we need to change IP address to the Router address IpTv (the incoming Multicast packer src address is from another multicast attacher on the Lan0 side)
                        IPv4.SourceAddress = RouterStatus.IPAddressIpTv

                        ' we have to update identification number to make the checksum work
                        IPv4.Id = NextPacketIdentification()

                        ' Recalculate checksums
                        IPv4.UpdateIPChecksum()

                        ' we need to replace Mac addresses with Router addresses
                        EthPacket.SourceHardwareAddress = RouterStatus.HWAddressIpTv
                        ' DestinationHwAddress should stay the same, SourceHwAddress is now PUBLIC !!!!

                        ' ready to send
                        ' number of packets sent by the router to the IpTv interface
                        RouterStatus.PacketSentIpTv = RouterStatus.PacketSentIpTv + 1
                        ' Skipped while the IpTv device is closed for a filter change from the
                        ' main loop.
                        If RouterControl.IsIpTvInterfaceCapturing Then RouterStatus.InterfaceIpTv.SendPacket(EthPacket)


                        ' write to the log file
                        MyLogStringLN("Ok     : Lan0 interface received an IGMP MembershipReport answer from " & IgmpSourceIp & " for group " & IgmpGroup)

                    Else

                        ' Upper Layers sent a Subcription request for a MulticastGroup outside of the routed range, we drop it
                        RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1 ' number of packets NOT to be processed or propagated by the router
                        ' HistorySize is reused as the field width here, so changing it also
                        ' changes this log layout.
                        MyLogStringLN("Ignored group " & APIgmpProxyLib.ConvertToFixLen(IgmpGroup, HistorySize) & ": Lan0 interface received an IGMP MembershipReport answer from " & IgmpSourceIp)

                    End If


                ElseIf IGMPv2.Type = IGMPMessageType.LeaveGroup Then

                    ' this is when Lan0 is receiving a LeaveGroup request, we need to forward it upward to the IpTv interface
                    If IsAddressWithinRoutedMulticastRange(IGMPv2.GroupAddress) Then

                        ' we need to remove the Client from the Group request Lists
                        ' this part is as per the code on the Membership Report to update requests ..
                        RouterStatus.PacketLeaveRequest = RouterStatus.PacketLeaveRequest + 1
                        CriticalBlockEnter()

                        ' let's see if we have this group, with this client, within our list ...
                        If Not IsNothing(RouterStatus.SubscribedMulticastGroups(IgmpGroup)) AndAlso (RouterStatus.SubscribedMulticastGroups(IgmpGroup) & " ").Contains(" " & IgmpSourceIp & " ") Then
                            ' ok we have something for this group, what's inside it?
                            ' first extract how many Contributing clients to this group we already have
                            Dim StringPart As String = RouterStatus.SubscribedMulticastGroups(IgmpGroup).Substring(3) & " "
                            Dim NumberPart As Integer = CInt(RouterStatus.SubscribedMulticastGroups(IgmpGroup).Substring(0, 3))
                            ' Only the whole address is removed, so "203.0.113.20" stays when "203.0.113.2" leaves.
                            RouterStatus.SubscribedMulticastGroups(IgmpGroup) = (NumberPart - 1).ToString("000") & StringPart.Replace(" " & IgmpSourceIp & " ", " ").TrimEnd()
                            ' remove the group if the last client requesting it leaves (the string is just "000")
                            If RouterStatus.SubscribedMulticastGroups(IgmpGroup) = "000" Then RouterStatus.SubscribedMulticastGroups.Remove(IgmpGroup)
                        End If

                        ' a Client could send a leave without a recorded subscription time
                        ' in this case we create it, so that the entry can be flagged below
                        If IsNothing(RouterStatus.ClientSubscriptionsTime(IgmpGroup & "->" & IgmpSourceIp)) Then RouterStatus.ClientSubscriptionsTime(IgmpGroup & "->" & IgmpSourceIp) = Now.Ticks.ToString
                        ' a Client<->Group relationship left on request is flagged as "SelfRemoved", to differentiate it from the "Expired" ones
                        RouterStatus.ClientSubscriptionsTime(IgmpGroup & "->" & IgmpSourceIp) = RouterStatus.ClientSubscriptionsTime(IgmpGroup & "->" & IgmpSourceIp) & " SelfRemoved"
                        ' let's Adapt the IpTV Capture Mode
                        SetInterfaceIpTvFilterAndCaptureMode()
                        CriticalBlockExit()

                        ' we need to change IP address to the Router address IpTv (the incoming Multicast packer src address is from another multicast attacher on the Lan0 side)
                        IPv4.SourceAddress = RouterStatus.IPAddressIpTv

                        ' we have to update identification number to make the checksum work
                        IPv4.Id = NextPacketIdentification()

                        ' Recalculate checksums
                        IPv4.UpdateIPChecksum()

                        ' we need to replace Mac addresses with Router addresses
                        EthPacket.SourceHardwareAddress = RouterStatus.HWAddressIpTv

                        ' ready to send
                        ' number of packets sent by the router to the IpTv interface
                        RouterStatus.PacketSentIpTv = RouterStatus.PacketSentIpTv + 1
                        If RouterControl.IsIpTvInterfaceCapturing Then RouterStatus.InterfaceIpTv.SendPacket(EthPacket)


                        ' write to the log file
                        MyLogStringLN("Ok     : Lan0 interface received an IGMP LeaveGroup request from " & IgmpSourceIp & " for group " & IgmpGroup)


                    Else

                        ' Upper Layers sent a Leave request for a MulticastGroup outside of the routed range, we drop it
                        RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1 ' number of packets NOT to be processed or propagated by the router
                        MyLogStringLN("Ignored group " & APIgmpProxyLib.ConvertToFixLen(IgmpGroup, HistorySize) & ": Lan0 interface received an IGMP LeaveGroup request from " & IgmpSourceIp)

                    End If


                Else

                    'this is not IGMP V2 which should be ignored
                    MyLogStringLN("Ignored: WRONG IGMP version (is it 3 ?) on Lan0 interface from " & IgmpSourceIp & " for group " & IgmpGroup)

                End If

            ElseIf IPv4.Protocol = ProtocolType.Udp Then

                ' we do not let UDP packets to pass through the Lan0 interface. This would only happen if we receive an UDP packet from an illegal Client towards the IpTv
                ' write to the log file
                RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1 ' number of packets NOT to be processed or propagated by the router
                MyLogStringLN("Error: UDP Packet received on Lan0 interface")

            Else

                ' this is not an IGMP or UDP packet, it doesn't belong to our normal course of operations and deserves to be dropped and logged
                RouterStatus.PacketDropped = RouterStatus.PacketDropped + 1  ' number of packets NOT to be processed or propagated by the router
                MyLogStringLN("Error: Non IGMP and Non UDP Packet received on Lan0 interface")

            End If

        Else

            ' this is not IP, this is not normal and I should log it
            MyLogStringLN("Error: Non IP Packet received on Lan0 interface")

        End If

    End Sub

    ''' <summary>
    ''' GroupAddressMaskRoutedIP must be set before capturing starts. GroupAddressMask must be in
    ''' the byte order of IPAddress.Address for the comparison to hold.
    ''' </summary>
    Private Function IsAddressWithinRoutedMulticastRange(ByVal ThisAddress As IPAddress) As Boolean
        ' we are checking whether an IP is within the [MulticastAddress/MulticastMask] range 
        ' if IpAddress (expressed as 32bit long) AND (NOT MulticastMask) = MulticastAddress then the address belongs to the given range
        If (ThisAddress.Address And (Not RouterStatus.GroupAddressMaskRoutedIP.Address)) = RouterStatus.GroupAddressMask Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Returns the next IP Id. The Id runs 1..65534 and wraps back to 1. Both capture threads call
    ''' this, so the update runs under IdentificationLock.
    ''' </summary>
    Private Function NextPacketIdentification() As UInt16
        SyncLock IdentificationLock
            PacketIdentification = PacketIdentification + 1
            ' The reset also keeps the increment from exceeding the UInt16 range.
            If PacketIdentification = UInt16.MaxValue Then PacketIdentification = 1
            Return PacketIdentification
        End SyncLock
    End Function

    Private Function CalculateIgmpCheckSum(ByVal SomeBytes() As Byte) As Int16
        ' the ones complement sum is calculated using the PacketDotNet library, then its two bytes are swapped
        Dim WorkerVariable As Integer = Utils.ChecksumUtils.OnesComplementSum(SomeBytes, 0, SomeBytes.Length)
        ' Swaps the two bytes. For 4660 (0x1234): Fix(4660 / 256) = 18 and the remainder is 52, so
        ' the result is 18 + 256 * 52 = 13330 (0x3412).
        WorkerVariable = CInt(Fix(WorkerVariable / 256) + (256 * (WorkerVariable - Fix(WorkerVariable / 256) * (256))))
        ' Returned as Int16, the type of IGMPv2Packet.Checksum, so values from 32768 go below zero.
        If WorkerVariable >= 32768 Then WorkerVariable = WorkerVariable - 65536
        Return WorkerVariable
    End Function

    ' this updates the filter in order to pass UDP only towards the Groups that have been joined
    Private Sub SetInterfaceIpTvFilterAndCaptureMode()

        ' we are selecting the right Capture Mode for the IpTv interface according to the current subscription status
        If RouterStatus.SubscribedMulticastGroups.Count = 0 Then
            ' if we didn't get nobody subscribed then we capture igmp only
            RouterStatus.InterfaceIpTvFilterRequested = "igmp"
        ElseIf RouterStatus.SubscribedMulticastGroups.Count = 1 Then
            ' we are on udp mode (we can remove 'igmp' part of the filter to save processing ...)
            RouterStatus.InterfaceIpTvFilterRequested = "igmp or (udp and dst host " & RouterStatus.SubscribedMulticastGroups.Keys(0) & ")"
        Else
            ' we are on udp mode (we can remove 'igmp' part of the filter to save processing ...)
            RouterStatus.InterfaceIpTvFilterRequested = "igmp or (udp and dst host " & RouterStatus.SubscribedMulticastGroups.Keys(0)
            ' The filter is only recorded here. StartRouter's loop compares it with the device
            ' filter and reopens the IpTv device within about a second, so the capture threads
            ' never reopen a device themselves. Every branch keeps "igmp", because without
            ' Membership Queries LastIGMPQueryTime is not refreshed and the router restarts after
            ' RouterRestartTimeout seconds.
            For index As Integer = 1 To RouterStatus.SubscribedMulticastGroups.Count - 1
                RouterStatus.InterfaceIpTvFilterRequested = RouterStatus.InterfaceIpTvFilterRequested & " or " & RouterStatus.SubscribedMulticastGroups.Keys(index)
            Next
            RouterStatus.InterfaceIpTvFilterRequested = RouterStatus.InterfaceIpTvFilterRequested & ")"
        End If
    End Sub

    ' this procedure periodically checks and removes "Expired" (no longer valid) Client subscriptions.
    ' Clients that just go away do not always send a LeaveGroup, so a subscription that is not refreshed by a Membership Report within 'MembershipTimeout' seconds is removed
    ' at most one Group is removed per call, the next call continues with the updated data
    Private Sub RemovedExpiredMemberships()
        Dim SingleClientList() As String
        Dim UpToDate As Boolean = False

        ' Runs on the main loop thread. Holding the critical block keeps it from interleaving with
        ' the handlers' Report and Leave updates.
        CriticalBlockEnter()
        Try

            ' the procedure checks all registered Client<->Group relationships and flags as 'Expired' those where we have not received a membership request refresh for more than 'RouterStatus.MembershipTimeout' seconds
            For index As Integer = 0 To RouterStatus.SubscribedMulticastGroups.Count - 1

                ' single clients for a given Group
                SingleClientList = RouterStatus.SubscribedMulticastGroups(index).Split(New [Char]() {" "c})

                ' The first token is the three digit counter. Dotted IPv4 text is never 3 characters
                ' long, so the length test tells the two apart. SingleClientList is a separate array,
                ' so rewriting the group string below does not disturb this loop.
                For counter As Integer = 0 To SingleClientList.Length - 1
                    ' parse each client of the list (the first item is the 3 digit counter, which is skipped)

                    If SingleClientList(counter).Length <> 3 Then

                        ' entries already flagged ("SelfRemoved" or "Expired") are skipped
                        If RouterStatus.ClientSubscriptionsTime(RouterStatus.SubscribedMulticastGroups.Keys(index) & "->" & SingleClientList(counter)).Contains(" ") Then Continue For

                        ' first get the time of the last subscription or renewal
                        Dim LastRequestTime As DateTime = New DateTime(Long.Parse(RouterStatus.ClientSubscriptionsTime(RouterStatus.SubscribedMulticastGroups.Keys(index) & "->" & SingleClientList(counter))))
                        ' A tick is 100 ns, so 10,000,000 ticks make a second. For 60 s the limit is
                        ' 600,000,000 ticks. Every listed client has a stamp, written under the same
                        ' lock when it was added. Unflagged stamps hold only digits, so Long.Parse
                        ' succeeds.
                        If Now.Subtract(LastRequestTime).Ticks > RouterStatus.MembershipTimeout * TimeSpan.TicksPerSecond Then

                            ' If so, we have to invalidate the entry x
                            RouterStatus.ClientSubscriptionsTime(RouterStatus.SubscribedMulticastGroups.Keys(index) & "->" & SingleClientList(counter)) = RouterStatus.ClientSubscriptionsTime(RouterStatus.SubscribedMulticastGroups.Keys(index) & "->" & SingleClientList(counter)) & " Expired"
                            RouterStatus.ClientLostRequest = RouterStatus.ClientLostRequest + 1

                            ' if expired -> remove the client from the group as well (and decrease its counter)
                            ' this part is as per the code on the Membership Leaving to update requests cancel ..
                            If Not IsNothing(RouterStatus.SubscribedMulticastGroups(RouterStatus.SubscribedMulticastGroups.Keys(index))) Then
                                ' ok we have something for this group, let's remove the client and recalculate the number
                                Dim StringPart As String = RouterStatus.SubscribedMulticastGroups(RouterStatus.SubscribedMulticastGroups.Keys(index)).Substring(3) & " "
                                Dim NumberPart As Integer = CInt(RouterStatus.SubscribedMulticastGroups(RouterStatus.SubscribedMulticastGroups.Keys(index)).Substring(0, 3))
                                ' Same string edit as for a LeaveGroup request.
                                RouterStatus.SubscribedMulticastGroups(RouterStatus.SubscribedMulticastGroups.Keys(index)) = (NumberPart - 1).ToString("000") & StringPart.Replace(" " & SingleClientList(counter) & " ", " ").TrimEnd()
                                ' remove the group if the last client requesting it leaves (the string is just "000")
                                If RouterStatus.SubscribedMulticastGroups(RouterStatus.SubscribedMulticastGroups.Keys(index)) = "000" Then
                                    ' the Group is removed, therefore we stop looping over the collection
                                    RouterStatus.SubscribedMulticastGroups.Remove(RouterStatus.SubscribedMulticastGroups.Keys(index))
                                    ' After Remove the indices shift and Count shrinks, while the For
                                    ' bounds were fixed at entry. Both loops therefore stop here, and
                                    ' the remaining groups wait for the next pass.
                                    UpToDate = True
                                End If
                            End If

                        End If

                        ' A) if a group has been deleted we break out of the Single client "for" loop
                        If UpToDate Then Exit For

                    End If

                Next

                ' B) and in that case we break out of the groups "for" loop too
                If UpToDate Then Exit For

            Next

            ' let's Adapt the IpTV Capture Mode
            SetInterfaceIpTvFilterAndCaptureMode()
        Finally
            ' Every exit path of this method passes here, an exception too, so the lock is always released.
            CriticalBlockExit()
        End Try

    End Sub

    ' ###############################
    ' Used to synchronize LogWrinting to the LogFile across different threads
    ' ###############################
    Public Sub MyLogStringLN(ByVal s As String)
        If RouterControl.LogActive = True Then
            ' Serializes log writes from both capture threads and the main loop.
            LogCriticalBlock.WaitOne()
            ' set the correct trace file (we need to resist for the case a new day started since closing and restarting APIgmpProxy)
            If RouterControl.LogFolderName.EndsWith("\") Then
                ' The name is rebuilt on every call, so lines written after midnight go to the new
                ' day's file.
                ApIgmpProxyLog.FileName = RouterControl.LogFolderName & "APIgmpProxy-" & Now.ToString("yyyy-MM-dd") & ".log"
            Else
                ApIgmpProxyLog.FileName = RouterControl.LogFolderName & "\APIgmpProxy-" & Now.ToString("yyyy-MM-dd") & ".log"
            End If
            ApIgmpProxyLog.LogStringLN(Now.ToString("[HH:mm:ss] ") & s)
            LogCriticalBlock.ReleaseMutex()
        End If
    End Sub

    Public Sub MyLogFlush()
        If RouterControl.LogActive = True Then
            LogCriticalBlock.WaitOne()
            ' Closing under the same mutex keeps it from interleaving with a write.
            ApIgmpProxyLog.LogClose()
            LogCriticalBlock.ReleaseMutex()
        End If
    End Sub

    Public Sub CriticalBlockEnter()
        ' A Mutex is owned by the thread that acquired it, so CriticalBlockExit must run on the
        ' same thread. Each acquisition needs its own release.
        RouterControl.InsideCriticalBlock.WaitOne()
    End Sub

    Public Sub CriticalBlockExit()
        RouterControl.InsideCriticalBlock.ReleaseMutex()
    End Sub

End Class
