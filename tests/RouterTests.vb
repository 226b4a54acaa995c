Imports PacketDotNet
Imports Xunit

''' <summary>
''' The router as the window runs it, on the test's veth pairs: frames go into the peers of
''' interfaces 1 and 2 and come out of the other peer.
''' </summary>
Public Class RouterTests
    Private Const Client As String = "203.0.113.2"
    Private Const Group As String = "239.1.1.1"

    Private Function Report(ByVal ReportGroup As String) As EthernetPacket
        ' IGMP type 0x16 is an IGMPv2 Membership Report; it is sent from the LAN peer to the group
        ' address and names the same group in its group field.
        Return IgmpFrame(LanName & "peer", Client, ReportGroup, &H16, ReportGroup)
    End Function

    ''' <summary>
    ''' Sends a frame into one interface's peer; returns the first frame that passes the filter
    ''' out of the other interface's peer, or Nothing.
    ''' </summary>
    Private Function Relayed(ByVal Sent As EthernetPacket, ByVal FromName As String, ByVal ToName As String, ByVal ToFilter As String, ByVal Milliseconds As Integer) As EthernetPacket
        ' The receiver captures before the sender sends, so a frame relayed at once is not lost;
        ' both peers are disposed even when nothing arrives and Nothing is returned.
        Using Receiver As New Peer(ToName & "peer", ToFilter)
            Using Sender As New Peer(FromName & "peer", "igmp")
                Sender.Send(Sent)
                Return Receiver.WaitFrame(Milliseconds)
            End Using
        End Using
    End Function

    Private Function RelayedToIpTv(ByVal Sent As EthernetPacket, ByVal IgmpType As String, ByVal Milliseconds As Integer) As EthernetPacket
        ' Matching on src IpTvIp counts only frames that the router has sent again with the IPTV
        ' interface's address, not some other copy of the frame sent into the LAN peer.
        Return Relayed(Sent, LanName, IpTvName, "igmp and igmp[0] = " & IgmpType & " and src " & IpTvIp, Milliseconds)
    End Function

    ''' <summary>
    ''' Waits until interface 1 captures again with the filter that the last Report asked for;
    ''' while it reopens, the router relays nothing to it.
    ''' </summary>
    Private Sub WaitForIpTvFilter(ByVal r As APIgmpProuterProcess)
        ' The filter must equal the one that was requested and capture must have resumed; until
        ' then a later relay could be missed, so the test waits up to 3 seconds.
        Assert.True(WaitUntil(Function() r.RouterStatus.InterfaceIpTv.Filter = r.RouterStatus.InterfaceIpTvFilterRequested AndAlso r.RouterControl.IsIpTvInterfaceCapturing, 3000))
    End Sub

    <Fact>
    Public Sub StartAndStopRouter()
        ' Started with the prompt still chosen, the router says it cannot start.
        MakeInterfaces()
        Dim Unchosen As MainForm = ShowForm(NewFolder())
        Unchosen.StartButton.PerformClick()
        ' With the prompt still chosen in the interface boxes, no device can be opened, and the
        ' router reports that it cannot start instead of running.
        Assert.True(WaitUntil(Function() Router(Unchosen).RouterControl.Message = "Error opening network interfaces, router cannot start", 3000))
        Unchosen.Close()
        Dim Form As MainForm = StartedForm()
        Assert.True(Router(Form).RouterControl.RouterIsRunning)
        Assert.False(Form.StartButton.Enabled)
        Assert.True(Form.StopButton.Enabled)
        Form.StopButton.PerformClick()
        ' Stop takes effect before PerformClick returns, since the state and both buttons are
        ' checked at once, with no wait.
        Assert.False(Router(Form).RouterControl.RouterIsRunning)
        Assert.Equal("Not Running", Form.LabelRouterStatus.Text)
        Assert.True(Form.StartButton.Enabled)
        Assert.False(Form.StopButton.Enabled)
        Form.Close()
    End Sub

    <Fact>
    Public Sub SavedAutostartStartsTheRouter()
        MakeInterfaces()
        Dim Folder As String = NewFolder()
        Dim Form As MainForm = ShowForm(Folder)
        ChooseInterfaces(Form)
        Form.AutoStartRouterCheckBox.Checked = True
        ' Auto minimize is saved with autostart, and the window that loads it must still start the
        ' router.
        Form.CheckBoxAutoMinimizeWindow.Checked = True
        Form.Button1.PerformClick()
        Form.Close()
        Dim Started As MainForm = ShowForm(Folder)
        ' Autostart runs after the window shows, so the test waits up to 5 seconds for the
        ' "Running since" message.
        Assert.True(WaitUntil(Function() Router(Started).RouterControl.Message.StartsWith("Running since"), 5000))
        Assert.False(Started.StartButton.Enabled)
        StopForm(Started)
    End Sub

    <Fact>
    Public Sub QueryIsRelayedToLanWithItsAddresses()
        Dim Form As MainForm = StartedForm()
        ' 0x11 is an IGMP Membership Query, sent into the IPTV peer so that it comes out on the
        ' LAN side.
        Dim Query As EthernetPacket = IgmpFrame(IpTvName & "peer", "198.51.100.2", Group, &H11, Group)
        Dim Out As EthernetPacket = Relayed(Query, IpTvName, LanName, "igmp and igmp[0] = 0x11", 3000)
        Assert.NotNull(Out)
        Dim Ip As IPv4Packet = Out.Extract(Of IPv4Packet)()
        Assert.Equal(LanIp, Ip.SourceAddress.ToString)
        Assert.Equal(Mac(LanName), Out.SourceHardwareAddress)
        ' The relayed query carries the LAN interface's own IP and MAC, so its IP header checksum
        ' must be valid for the new source address.
        Assert.True(Ip.ValidIPChecksum)
        Assert.Equal(1UL, Router(Form).RouterStatus.PacketQueryRequest)
        StopForm(Form)
    End Sub

    <Fact>
    Public Sub ReportAndLeaveAreRelayedAndKeepTheTable()
        Dim Form As MainForm = StartedForm()
        Dim r As APIgmpProuterProcess = Router(Form)
        Dim Out As EthernetPacket = RelayedToIpTv(Report(Group), "0x16", 3000)
        Assert.NotNull(Out)
        Assert.Equal(Mac(IpTvName), Out.SourceHardwareAddress)
        ' The first Report creates the table entry with count 001 and asks for a new IPTV filter
        ' that names the group.
        Assert.Equal("001 " & Client, r.RouterStatus.SubscribedMulticastGroups(Group))
        Assert.Contains(Group, r.RouterStatus.InterfaceIpTvFilterRequested)
        ' The filter must be in place before the Leave, since nothing is relayed to interface 1
        ' while it reopens.
        WaitForIpTvFilter(r)
        Dim Leave As EthernetPacket = IgmpFrame(LanName & "peer", Client, Group, &H17, Group)
        Assert.NotNull(RelayedToIpTv(Leave, "0x17", 3000))
        ' 0x17 is an IGMPv2 Leave Group; as the last client leaves, the group is removed and its
        ' time entry ends in "SelfRemoved".
        Assert.Null(r.RouterStatus.SubscribedMulticastGroups(Group))
        Assert.EndsWith("SelfRemoved", r.RouterStatus.ClientSubscriptionsTime(Group & "->" & Client))
        ' A client whose address begins another client's address is a client of its own, and its
        ' Leave, even sent twice, removes only itself.
        Using Lan As New Peer(LanName & "peer", "igmp")
            Lan.Send(IgmpFrame(LanName & "peer", Client & "0", Group, &H16, Group))
            Assert.True(WaitUntil(Function() r.RouterStatus.SubscribedMulticastGroups(Group) IsNot Nothing, 3000))
            Lan.Send(Report(Group))
            Assert.True(WaitUntil(Function() r.RouterStatus.SubscribedMulticastGroups(Group) = "002 " & Client & "0 " & Client, 3000))
            Lan.Send(Leave)
            Lan.Send(Leave)
            ' The leave counter reaches 3, from the first Leave and these two, so both Leaves are
            ' seen before the table is checked.
            Assert.True(WaitUntil(Function() r.RouterStatus.PacketLeaveRequest = 3UL, 3000))
        End Using
        Assert.Equal("001 " & Client & "0", r.RouterStatus.SubscribedMulticastGroups(Group))
        StopForm(Form)
    End Sub

    <Fact>
    Public Sub UdpToSubscribedGroupIsRelayedAndCounted()
        Dim Form As MainForm = StartedForm()
        Dim r As APIgmpProuterProcess = Router(Form)
        ' With two groups the filter names both, as "dst host A or B".
        Assert.NotNull(RelayedToIpTv(Report(Group), "0x16", 3000))
        WaitForIpTvFilter(r)
        Assert.NotNull(RelayedToIpTv(Report("239.1.1.2"), "0x16", 3000))
        WaitForIpTvFilter(r)
        ' The UDP frame is relayed only if its group is one that the IPTV filter now names.
        Dim Out As EthernetPacket = Relayed(Frame(IpTvName & "peer", "198.51.100.2", "239.1.1.2", ProtocolType.Udp, New Byte(99) {}), IpTvName, LanName, "udp", 3000)
        Assert.NotNull(Out)
        Assert.Equal("239.1.1.2", Out.Extract(Of IPv4Packet)().DestinationAddress.ToString)
        Assert.Equal(1UL, r.RouterStatus.PacketSentUdpLan0)
        ' 142 bytes is the whole frame: 100 bytes of payload, 8 of UDP header, 20 of IPv4 header
        ' and 14 of Ethernet header.
        Assert.Equal(142UL, r.RouterStatus.ByteSentUdpLan0)
        StopForm(Form)
    End Sub

    <Fact>
    Public Sub IgmpV3ReportIsIgnoredAndTheRouterKeepsRelaying()
        Dim Form As MainForm = StartedForm()
        Dim r As APIgmpProuterProcess = Router(Form)
        Dim LogFile As String = LogTo(Form)
        ' An IGMPv3 Report (type 0x22) with one record for the group.
        Dim V3 As Byte() = {&H22, 0, 0, 0, 0, 0, 0, 1, 4, 0, 0, 0, 239, 1, 1, 1}
        ' Within 1.5 seconds the IGMPv3 Report must not come out of the IPTV peer at all.
        Assert.Null(Relayed(Frame(LanName & "peer", Client, Group, ProtocolType.Igmp, V3), LanName, IpTvName, "igmp and src " & IpTvIp, 1500))
        Assert.True(r.RouterControl.RouterIsRunning)
        ' Once the v3 frame has been ignored, the router keeps running and still relays a v2
        ' Report for the same group.
        Assert.NotNull(RelayedToIpTv(Report(Group), "0x16", 3000))
        r.MyLogFlush()
        Assert.Contains("Ignored: WRONG IGMP version (is it 3 ?) on Lan0 interface from " & Client, ReadLog(LogFile))
        StopForm(Form)
    End Sub

    <Fact>
    Public Sub ReportOutsideRoutedRangeIsDropped()
        Dim Form As MainForm = StartedForm()
        Dim r As APIgmpProuterProcess = Router(Form)
        Form.GroupAddressTextBox.Text = "239.1.0.0"
        ' These are changed on the running router without saving, and the next Report is judged
        ' against them.
        Form.GroupMaskTextBox.Text = "0.0.255.255"
        Dim Dropped As ULong = r.RouterStatus.PacketDropped
        Assert.Null(RelayedToIpTv(Report("239.2.2.2"), "0x16", 1500))
        Assert.True(r.RouterStatus.PacketDropped > Dropped)
        Assert.Equal(0, r.RouterStatus.SubscribedMulticastGroups.Count)
        StopForm(Form)
    End Sub

    <Fact>
    Public Sub UnrefreshedSubscriptionExpires()
        Dim Form As MainForm = StartedForm()
        Dim r As APIgmpProuterProcess = Router(Form)
        ' The 2 second timeout makes both subscriptions expire within the test's 6 second wait,
        ' since no Report renews them.
        r.RouterStatus.MembershipTimeout = 2
        ' The second client's address begins with the first one's.
        Using Lan As New Peer(LanName & "peer", "igmp")
            Lan.Send(Report(Group))
            Lan.Send(IgmpFrame(LanName & "peer", Client & "0", Group, &H16, Group))
            ' Each client is counted as lost on its own, so the counter must reach 2, although one
            ' address begins the other.
            Assert.True(WaitUntil(Function() r.RouterStatus.ClientLostRequest = 2UL, 6000))
        End Using
        Assert.EndsWith("Expired", r.RouterStatus.ClientSubscriptionsTime(Group & "->" & Client))
        Assert.Null(r.RouterStatus.SubscribedMulticastGroups(Group))
        StopForm(Form)
    End Sub

    <Fact>
    Public Sub RouterRestartsWithoutQueriesAndKeepsRelaying()
        Dim Form As MainForm = StartedForm()
        Dim r As APIgmpProuterProcess = Router(Form)
        Dim LogFile As String = LogTo(Form)
        r.RouterStatus.RouterRestartTimeout = 2
        Assert.True(WaitUntil(Function()
                                  ' Flushing inside the wait writes buffered lines on each poll,
                                  ' so the restart message can show up in the file.
                                  r.MyLogFlush()
                                  Return IO.File.Exists(LogFile) AndAlso ReadLog(LogFile).Contains("Info : Router Restart Complete.")
                              End Function, 8000))
        ' Setting the timeout back to 1800 keeps a second restart from cutting into the relay
        ' check below.
        r.RouterStatus.RouterRestartTimeout = 1800
        Assert.Contains("Error: Restarting Router ...", ReadLog(LogFile))
        ' After the restart the router still relays a Report to the IPTV side.
        Assert.NotNull(RelayedToIpTv(Report(Group), "0x16", 3000))
        StopForm(Form)
    End Sub
End Class
