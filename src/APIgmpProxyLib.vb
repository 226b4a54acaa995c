' Builds the text entries for a network interface selection list from the capture devices found on
' the machine. Entry 0 holds a prompt, or a message when no device exists. Each later entry joins
' a device's IPv4 address, padded to 16 characters, with its MAC text, padded to 17, so the
' columns line up.
Imports SharpPcap

Module APIgmpProxyLib
#Region "General Functions"
    ''' <summary>
    ''' Get a list of network Devices
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetDeviceInterfaces(ByRef DeviceInterfaces As String())

        Dim devices As CaptureDeviceList = CaptureDeviceList.Instance

        ' If no device exists...
        If devices.Count < 1 Then
            ReDim DeviceInterfaces(0)
            DeviceInterfaces(0) = "No network interface were found on this machine"
            Exit Sub
        End If

        ' The upper bound is devices.Count, which gives Count+1 slots: the prompt sits at 0 and
        ' devices fill 1 to Count.
        ReDim DeviceInterfaces(devices.Count)
        DeviceInterfaces(0) = "Select a network interface"

        Dim iDevice As Integer = 0
        Dim wdevice As WinPcap.WinPcapDevice
        For Each dev As ICaptureDevice In devices
            iDevice += 1
            wdevice = CType(dev, WinPcap.WinPcapDevice)

            Dim IpAddress As String = "No IP assigned"
            Dim MacAddress As String = "No MAC assigned"

            For i As Integer = 0 To wdevice.Addresses.Count - 1
                'Returns IP Address
                If wdevice.Addresses(i).Addr.sa_family = System.Net.Sockets.AddressFamily.InterNetwork Then
                    ' If a device has several IPv4 addresses, the last one in the list wins.
                    IpAddress = wdevice.Addresses(i).Addr.ipAddress.ToString
                End If

                'Returns Mac Address
                If wdevice.Addresses(i).Addr.sa_family = 0 Then
                    MacAddress = PacketDotNet.Utils.HexPrinter.PrintMACAddress(wdevice.Addresses(i).Addr.hardwareAddress)
                End If
            Next
            DeviceInterfaces(iDevice) = ConvertToFixLen(IpAddress, 16) & ConvertToFixLen(MacAddress, 17)
        Next

    End Sub

    Public Function ConvertToFixLen(ByVal Value As String, ByVal Length As Integer) As String
        If Length - Value.Length > 0 Then
            Return (Value + Space(Length - Value.Length))
        Else
            Return (Value.Substring(0, Length))
        End If
    End Function
#End Region

End Module
