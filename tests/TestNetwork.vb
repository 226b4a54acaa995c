Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Reflection
Imports PacketDotNet
Imports SharpPcap

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The router's two interfaces, veth pairs made once for the run inside its network namespace:
''' interface 1 (IpTv) 198.51.100.1 and interface 2 (LAN) 203.0.113.1. The tests use the peers.
''' </summary>
Module TestNetwork
    Public Const IpTvName As String = "apiptv"
    Public Const LanName As String = "aplan"
    Public Const IpTvIp As String = "198.51.100.1"
    Public Const LanIp As String = "203.0.113.1"
    Private Made As Boolean
    Private ReadOnly Shown As New List(Of MainForm)

    Public Sub MakeInterfaces()
        If Made Then Return
        ' Test interfaces are made only inside a network namespace made for the run.
        If Run("ip", "netns identify " & Process.GetCurrentProcess.Id).Trim = "" Then Throw New InvalidOperationException("Run the tests with ip netns exec in a namespace made for the run")
        For Each Pair As String() In {New String() {IpTvName, IpTvIp}, New String() {LanName, LanIp}}
            Run("ip", "link add " & Pair(0) & " type veth peer name " & Pair(0) & "peer")
            Run("ip", "addr add " & Pair(1) & "/24 dev " & Pair(0))
            Run("ip", "link set " & Pair(0) & " up")
            Run("ip", "link set " & Pair(0) & "peer up")
        Next
        Made = True
    End Sub

    Private Function Run(ByVal Program As String, ByVal Arguments As String) As String
        Dim Info As New ProcessStartInfo(Program, Arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(Info)
            Dim Output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return Output
        End Using
    End Function

    Public Function Mac(ByVal Name As String) As PhysicalAddress
        Return PhysicalAddress.Parse(IO.File.ReadAllText("/sys/class/net/" & Name & "/address").Trim.ToUpper.Replace(":", "-"))
    End Function

    ''' <summary>
    ''' The combo entry of an interface, as GetDeviceInterfaces makes it.
    ''' </summary>
    Public Function Entry(ByVal Name As String, ByVal Ip As String) As String
        Return Ip.PadRight(16) & Utils.HexPrinter.PrintMACAddress(Mac(Name)).PadRight(17)
    End Function

    ''' <summary>
    ''' An IGMPv2 message (type 0x11 query, 0x16 report, 0x17 leave) sent from a peer.
    ''' </summary>
    Public Function IgmpFrame(ByVal Peer As String, ByVal SourceIp As String, ByVal DestinationIp As String, ByVal Type As Byte, ByVal Group As String) As EthernetPacket
        Dim Igmp As Byte() = {Type, 100, 0, 0, 0, 0, 0, 0}
        IPAddress.Parse(Group).GetAddressBytes().CopyTo(Igmp, 4)
        Return Frame(Peer, SourceIp, DestinationIp, ProtocolType.Igmp, Igmp)
    End Function

    Public Function Frame(ByVal Peer As String, ByVal SourceIp As String, ByVal DestinationIp As String, ByVal Protocol As ProtocolType, ByVal Payload As Byte()) As EthernetPacket
        Dim Ip As New IPv4Packet(IPAddress.Parse(SourceIp), IPAddress.Parse(DestinationIp)) With {.Protocol = Protocol, .TimeToLive = 1}
        If Protocol = ProtocolType.Udp Then
            Ip.PayloadPacket = New UdpPacket(5000, 5000) With {.PayloadData = Payload}
            Ip.PayloadPacket.UpdateCalculatedValues()
        Else
            Ip.PayloadData = Payload
        End If
        Ip.UpdateCalculatedValues()
        Ip.UpdateIPChecksum()
        Dim Group As Byte() = IPAddress.Parse(DestinationIp).GetAddressBytes()
        Dim Multicast As New PhysicalAddress(New Byte() {1, 0, &H5E, Group(1) And &H7F, Group(2), Group(3)})
        Return New EthernetPacket(Mac(Peer), Multicast, EthernetType.IPv4) With {.PayloadPacket = Ip}
    End Function

    ''' <summary>
    ''' Sends frames into a peer and collects what the peer receives that passes its filter.
    ''' </summary>
    Public Class Peer
        Implements IDisposable
        Private ReadOnly Device As ICaptureDevice
        Private ReadOnly Received As New List(Of Packet)

        Public Sub New(ByVal Name As String, ByVal Filter As String)
            For Each d As ICaptureDevice In CaptureDeviceList.Instance
                If CType(d, WinPcap.WinPcapDevice).Name = Name Then Device = d
            Next
            Device.Open(DeviceMode.Promiscuous, 100)
            Device.Filter = Filter
            AddHandler Device.OnPacketArrival, Sub(s, e)
                                                    SyncLock Received
                                                        Received.Add(Packet.ParsePacket(e.Packet.LinkLayerType, e.Packet.Data))
                                                    End SyncLock
                                                End Sub
            Device.StartCapture()
        End Sub

        Public Sub Send(ByVal p As Packet)
            Device.SendPacket(p)
        End Sub

        ''' <summary>
        ''' The first frame received within the time, or Nothing.
        ''' </summary>
        Public Function WaitFrame(ByVal Milliseconds As Integer) As EthernetPacket
            Dim Until As DateTime = Now.AddMilliseconds(Milliseconds)
            Do While Now < Until
                SyncLock Received
                    If Received.Count > 0 Then Return Received(0).Extract(Of EthernetPacket)()
                End SyncLock
                Threading.Thread.Sleep(50)
            Loop
            Return Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Device.StopCapture()
            Device.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Waits until the condition holds or the time runs out; returns whether it held.
    ''' </summary>
    Public Function WaitUntil(ByVal Condition As Func(Of Boolean), ByVal Milliseconds As Integer) As Boolean
        Dim Until As DateTime = Now.AddMilliseconds(Milliseconds)
        Do Until Condition()
            If Now > Until Then Return False
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    Public Function NewFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "apigmp-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>
    ''' Turns the window's event log on in a new folder; returns the path of today's file.
    ''' </summary>
    Public Function LogTo(ByVal Form As MainForm) As String
        Dim LogFolder As String = NewFolder()
        Form.TextBoxLogFolder.Text = LogFolder
        Form.CheckBoxLog.Checked = True
        Return IO.Path.Combine(LogFolder, "APIgmpProxy-" & Now.ToString("yyyy-MM-dd") & ".log")
    End Function

    ''' <summary>
    ''' The log file's text, read by cat: under Mono, a handle of the test's own on the file would
    ''' make the running router's open for writing fail, or fail itself.
    ''' </summary>
    Public Function ReadLog(ByVal LogFile As String) As String
        Return Run("cat", LogFile)
    End Function

    ''' <summary>
    ''' A main window shown as the program shows it, with the config folder given in the registry.
    ''' </summary>
    Public Function ShowForm(ByVal ConfigFolder As String) As MainForm
        ' A test that failed may have left its router running: it is stopped first.
        For Each Old As MainForm In Shown
            If Router(Old).RouterControl.RouterIsRunning Then Router(Old).StopRouter()
            WaitUntil(Function() Not Router(Old).RouterControl.RouterIsRunning, 5000)
        Next
        Shown.Clear()
        SaveSetting("APIgmpProxy", "APIgmpProxy", "ConfigFolder", ConfigFolder)
        Dim Form As New MainForm
        Shown.Add(Form)
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    Public Function Router(ByVal Form As MainForm) As APIgmpProuterProcess
        Return CType(GetType(MainForm).GetField("MyIgmpRouterProcess", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), APIgmpProuterProcess)
    End Function

    ''' <summary>
    ''' Chooses the test's interfaces 1 and 2 in the combos, as a user does.
    ''' </summary>
    Public Sub ChooseInterfaces(ByVal Form As MainForm)
        Form.Interface1ComboBox.SelectedItem = Entry(IpTvName, IpTvIp)
        Form.Interface2ComboBox.SelectedItem = Entry(LanName, LanIp)
    End Sub

    ''' <summary>
    ''' Chooses both interfaces and clicks Start Router.
    ''' </summary>
    Public Function StartedForm() As MainForm
        MakeInterfaces()
        Dim Form As MainForm = ShowForm(NewFolder())
        ChooseInterfaces(Form)
        Form.StartButton.PerformClick()
        WaitUntil(Function() Router(Form).RouterControl.Message.StartsWith("Running since"), 5000)
        Return Form
    End Function

    Public Sub StopForm(ByVal Form As MainForm)
        Form.StopButton.PerformClick()
        Form.Close()
    End Sub
End Module
