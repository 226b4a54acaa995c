' Stand-in for the SharpPcap capture API that APIgmpProxy calls, handing on to Debian's libpcap
' (libpcap0.8). Only the members that the program calls are here.
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

''' <summary>
''' How a device is opened: Promiscuous also captures frames not addressed to the device.
''' </summary>
Public Enum DeviceMode
    Promiscuous = 1
End Enum

Public Delegate Sub PacketArrivalEventHandler(ByVal sender As Object, ByVal e As CaptureEventArgs)

''' <summary>
''' One captured frame and the link layer it was captured on.
''' </summary>
Public Class RawCapture
    Public ReadOnly LinkLayerType As PacketDotNet.LinkLayers
    Public ReadOnly Data As Byte()

    Public Sub New(ByVal LinkLayerType As PacketDotNet.LinkLayers, ByVal Data As Byte())
        Me.LinkLayerType = LinkLayerType
        Me.Data = Data
    End Sub
End Class

Public Class CaptureEventArgs
    Inherits EventArgs
    Public ReadOnly Packet As RawCapture

    Public Sub New(ByVal Packet As RawCapture)
        Me.Packet = Packet
    End Sub
End Class

''' <summary>
''' A socket address of a device: sa_family 2 holds ipAddress, sa_family 0 holds hardwareAddress.
''' </summary>
Public Class Sockaddr
    Public sa_family As Integer
    Public ipAddress As IPAddress
    Public hardwareAddress As PhysicalAddress
End Class

Public Class PcapAddress
    Public Addr As Sockaddr
End Class

Public Interface ICaptureDevice
    Sub Open(ByVal Mode As DeviceMode, ByVal ReadTimeoutMilliseconds As Integer)
    Property Filter As String
    Event OnPacketArrival As PacketArrivalEventHandler
    Sub StartCapture()
    Sub StopCapture()
    Sub Close()
    Sub SendPacket(ByVal p As PacketDotNet.Packet)
End Interface

''' <summary>
''' The capture devices of this machine, as pcap_findalldevs lists them at each call of Instance.
''' </summary>
Public Class CaptureDeviceList
    Inherits System.Collections.ObjectModel.ReadOnlyCollection(Of ICaptureDevice)

    Private Sub New(ByVal Devices As List(Of ICaptureDevice))
        MyBase.New(Devices)
    End Sub

    Public Shared ReadOnly Property Instance As CaptureDeviceList
        Get
            Dim Devices As New List(Of ICaptureDevice)
            Dim AllDevs As IntPtr
            Dim ErrBuf As New StringBuilder(256)
            If LibPcap.pcap_findalldevs(AllDevs, ErrBuf) <> 0 Then Throw New Exception(ErrBuf.ToString)
            Dim Dev As IntPtr = AllDevs
            Do While Dev <> IntPtr.Zero
                Devices.Add(New WinPcap.WinPcapDevice(Dev))
                Dev = Marshal.ReadIntPtr(Dev)
            Loop
            LibPcap.pcap_freealldevs(AllDevs)
            Return New CaptureDeviceList(Devices)
        End Get
    End Property
End Class

''' <summary>
''' The libpcap functions used, from Debian's libpcap0.8.
''' </summary>
Friend Module LibPcap
    Friend Declare Function pcap_findalldevs Lib "libpcap.so.0.8" (ByRef AllDevs As IntPtr, ByVal ErrBuf As StringBuilder) As Integer
    Friend Declare Sub pcap_freealldevs Lib "libpcap.so.0.8" (ByVal AllDevs As IntPtr)
    Friend Declare Function pcap_open_live Lib "libpcap.so.0.8" (ByVal Device As String, ByVal SnapLen As Integer, ByVal Promisc As Integer, ByVal ToMs As Integer, ByVal ErrBuf As StringBuilder) As IntPtr
    Friend Declare Function pcap_datalink Lib "libpcap.so.0.8" (ByVal Handle As IntPtr) As Integer
    Friend Declare Function pcap_compile Lib "libpcap.so.0.8" (ByVal Handle As IntPtr, ByVal Program As IntPtr, ByVal Filter As String, ByVal Optimize As Integer, ByVal NetMask As UInteger) As Integer
    Friend Declare Function pcap_setfilter Lib "libpcap.so.0.8" (ByVal Handle As IntPtr, ByVal Program As IntPtr) As Integer
    Friend Declare Sub pcap_freecode Lib "libpcap.so.0.8" (ByVal Program As IntPtr)
    Friend Declare Function pcap_geterr Lib "libpcap.so.0.8" (ByVal Handle As IntPtr) As IntPtr
    Friend Declare Function pcap_next_ex Lib "libpcap.so.0.8" (ByVal Handle As IntPtr, ByRef Header As IntPtr, ByRef Data As IntPtr) As Integer
    Friend Declare Function pcap_sendpacket Lib "libpcap.so.0.8" (ByVal Handle As IntPtr, ByVal Buffer As Byte(), ByVal Size As Integer) As Integer
    Friend Declare Function pcap_setnonblock Lib "libpcap.so.0.8" (ByVal Handle As IntPtr, ByVal NonBlock As Integer, ByVal ErrBuf As StringBuilder) As Integer
    Friend Declare Sub pcap_close Lib "libpcap.so.0.8" (ByVal Handle As IntPtr)
End Module

Namespace WinPcap

    ''' <summary>
    ''' A device of pcap_findalldevs with its IPv4 and hardware addresses.
    ''' </summary>
    Public Class WinPcapDevice
        Implements ICaptureDevice

        Public ReadOnly Name As String
        Public ReadOnly Addresses As New List(Of PcapAddress)
        Private Handle As IntPtr = IntPtr.Zero
        Private LinkType As PacketDotNet.LinkLayers
        Private CurrentFilter As String
        Private CaptureThread As Thread
        Private Capturing As Boolean

        Public Event OnPacketArrival As PacketArrivalEventHandler Implements ICaptureDevice.OnPacketArrival

        ''' <summary>
        ''' Reads a pcap_if entry: name, then its address list, keeping AF_INET (2) and AF_PACKET (17)
        ''' entries; the MAC comes from the AF_PACKET entry.
        ''' </summary>
        Friend Sub New(ByVal PcapIf As IntPtr)
            Name = Marshal.PtrToStringAnsi(Marshal.ReadIntPtr(PcapIf, IntPtr.Size))
            Dim Address As IntPtr = Marshal.ReadIntPtr(PcapIf, 3 * IntPtr.Size)
            Do While Address <> IntPtr.Zero
                Dim Sa As IntPtr = Marshal.ReadIntPtr(Address, IntPtr.Size)
                If Sa <> IntPtr.Zero Then
                    Dim Family As Integer = Marshal.ReadInt16(Sa)
                    If Family = 2 Then
                        Dim Ip(3) As Byte
                        Marshal.Copy(Sa + 4, Ip, 0, 4)
                        Addresses.Add(New PcapAddress With {.Addr = New Sockaddr With {.sa_family = 2, .ipAddress = New IPAddress(Ip)}})
                    ElseIf Family = 17 Then
                        Dim Mac(Marshal.ReadByte(Sa, 11) - 1) As Byte
                        Marshal.Copy(Sa + 12, Mac, 0, Mac.Length)
                        Addresses.Add(New PcapAddress With {.Addr = New Sockaddr With {.sa_family = 0, .hardwareAddress = New PhysicalAddress(Mac)}})
                    End If
                End If
                Address = Marshal.ReadIntPtr(Address)
            Loop
        End Sub

        Public Sub Open(ByVal Mode As DeviceMode, ByVal ReadTimeoutMilliseconds As Integer) Implements ICaptureDevice.Open
            Dim ErrBuf As New StringBuilder(256)
            Handle = pcap_open_live(Name, 65536, If(Mode = DeviceMode.Promiscuous, 1, 0), ReadTimeoutMilliseconds, ErrBuf)
            If Handle = IntPtr.Zero Then Throw New Exception(ErrBuf.ToString)
            LinkType = CType(pcap_datalink(Handle), PacketDotNet.LinkLayers)
            ' On Linux a blocking read can wait past the read timeout while nothing arrives, which
            ' would keep the capture thread from ever ending; CaptureLoop polls instead.
            pcap_setnonblock(Handle, 1, ErrBuf)
        End Sub

        ''' <summary>
        ''' Compiled and set on the open device; reads back the last string set.
        ''' </summary>
        Public Property Filter As String Implements ICaptureDevice.Filter
            Get
                Return CurrentFilter
            End Get
            Set(ByVal value As String)
                ' A bpf_program is a length followed by a pointer.
                Dim Program As IntPtr = Marshal.AllocHGlobal(2 * IntPtr.Size)
                Try
                    If pcap_compile(Handle, Program, value, 1, &HFFFFFFFFUI) <> 0 Then Throw New Exception(Marshal.PtrToStringAnsi(pcap_geterr(Handle)))
                    Dim Result As Integer = pcap_setfilter(Handle, Program)
                    pcap_freecode(Program)
                    If Result <> 0 Then Throw New Exception(Marshal.PtrToStringAnsi(pcap_geterr(Handle)))
                    CurrentFilter = value
                Finally
                    Marshal.FreeHGlobal(Program)
                End Try
            End Set
        End Property

        Public Sub StartCapture() Implements ICaptureDevice.StartCapture
            Capturing = True
            CaptureThread = New Thread(AddressOf CaptureLoop)
            CaptureThread.IsBackground = True
            CaptureThread.Start()
        End Sub

        Public Sub StopCapture() Implements ICaptureDevice.StopCapture
            Capturing = False
            If Not IsNothing(CaptureThread) Then CaptureThread.Join()
            CaptureThread = Nothing
        End Sub

        ''' <summary>
        ''' Reads with pcap_next_ex until StopCapture clears Capturing, sleeping while nothing waits.
        ''' pcap_pkthdr holds a timeval, then caplen.
        ''' </summary>
        Private Sub CaptureLoop()
            Dim Header, Data As IntPtr
            Do While Capturing
                Dim Result As Integer = pcap_next_ex(Handle, Header, Data)
                If Result < 0 Then Exit Do
                If Result = 0 Then Thread.Sleep(10)
                If Result = 1 AndAlso Capturing Then
                    Dim Bytes(Marshal.ReadInt32(Header, 2 * IntPtr.Size) - 1) As Byte
                    Marshal.Copy(Data, Bytes, 0, Bytes.Length)
                    RaiseEvent OnPacketArrival(Me, New CaptureEventArgs(New RawCapture(LinkType, Bytes)))
                End If
            Loop
        End Sub

        Public Sub Close() Implements ICaptureDevice.Close
            If Handle <> IntPtr.Zero Then pcap_close(Handle)
            Handle = IntPtr.Zero
        End Sub

        Public Sub SendPacket(ByVal p As PacketDotNet.Packet) Implements ICaptureDevice.SendPacket
            Dim Bytes As Byte() = p.Bytes
            If pcap_sendpacket(Handle, Bytes, Bytes.Length) <> 0 Then Throw New Exception(Marshal.PtrToStringAnsi(pcap_geterr(Handle)))
        End Sub

        ''' <summary>
        ''' The name, then each address: IPv4 dotted, the MAC as plain hex digits.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim Text As String = "Name: " & Name & vbLf
            For Each a As PcapAddress In Addresses
                If a.Addr.sa_family = 2 Then Text = Text & "Addr: " & a.Addr.ipAddress.ToString & vbLf
                If a.Addr.sa_family = 0 Then Text = Text & "HW addr: " & a.Addr.hardwareAddress.ToString & vbLf
            Next
            Return Text
        End Function
    End Class

End Namespace
