Imports System.Collections.Generic
Imports Pribero.Connections
Imports System.Text
Imports System.Net
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net.Dns
Imports System.Net.Mail


Namespace Connections
Public NotInheritable Class Discovery


    Private Sub New()
        'To prevent accidental class instantiation
    End Sub

    'Returns list of unique serial numbers
    Public Shared Function DiscoverAll() As IConnection()

        ' USB results come first, then Ethernet, and duplicates are not removed. A discovery that
        ' fails adds nothing, so the result is never Nothing.
        Dim returnValue As New List(Of IConnection)
        Dim tempArray() As IConnection

        tempArray = DiscoverUsb()
        If tempArray IsNot Nothing Then returnValue.AddRange(tempArray)
        tempArray = DiscoverEthernet()
        If tempArray IsNot Nothing Then returnValue.AddRange(tempArray)

        Return returnValue.ToArray

    End Function

    ''' <summary>
    ''' Searches for USBComConnected devices on local machine and uses their relative virtual port numbers to create USBComConnection
    ''' instances. Compatible with chipsets using exposure of serial number for port numbers for assignment and reading
    ''' Requires 2 registry key entries to properly populate array.
    ''' </summary>
    ''' <returns>Array of type USBComConnection</returns>
    ''' <remarks></remarks>
    Public Shared Function DiscoverUsb() As IConnection()

        Dim returnValue As New List(Of IConnection)
        Dim listItem As IConnection()
        Try

            ' Two serial driver service keys are checked against the same Enum tree. An exception
            ' in either drops the whole USB result.
            listItem = UsbComEnumerateRegistry(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\"), _
                                               Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\usbser\Enum\"))
            If listItem IsNot Nothing Then returnValue.AddRange(listItem)

            listItem = UsbComEnumerateRegistry(Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Enum\"), _
                                               Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\FTSER2K\Enum\"))
            If listItem IsNot Nothing Then returnValue.AddRange(listItem)


            Return returnValue.ToArray


        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Private Shared Function UsbComEnumerateRegistry(ByVal regKeyInstalled As Microsoft.Win32.RegistryKey, ByVal regKeyConnected As Microsoft.Win32.RegistryKey) As IConnection()

        Dim returnValue As New List(Of IConnection)

        ' A missing key means that driver has no entries; Nothing is returned and the caller adds
        ' nothing.
        If regKeyConnected Is Nothing Or regKeyInstalled Is Nothing Then
            Return Nothing
        End If


        ' Windows versions with a major version of 4 or lower return Nothing.
        If Environment.OSVersion.Version.Major > 4 Then


            Try
                Dim connectionItem As UsbConnection = Nothing
                Dim keyString As String
                ' Count holds how many instance values the service key lists, named "0" to
                ' Count-1. A missing Count gives -1 here, so the loop is skipped and an empty
                ' array is returned.
                Dim keyIndex As Integer = CInt(regKeyConnected.GetValue("Count")) - 1
                Dim valueRegKey As Microsoft.Win32.RegistryKey

                For i As Integer = 0 To keyIndex

                    ' Each value is an instance path relative to the Enum key; the same path is
                    ' opened below to read its port name.
                    keyString = CStr(regKeyConnected.GetValue(i.ToString))
                    If keyString.ToUpper.Contains(UsbConnection.VID_PRIBERO_S) AndAlso keyString.Length >= 21 Then 'keyString is at least USB\VID_0683&PID_0000


                        If keyString.ToUpper.Contains("PID_") Then
                            'Get index of PID and create string with same length info
                            Dim pidIndex As Integer = keyString.ToUpper.IndexOf("PID_") + 4
                            Dim pidString As String = keyString.Substring(pidIndex, 4)
                            Try
                                ' The four characters after "PID_" are parsed as hex, so "1490"
                                ' becomes &H1490 (5264). A product ID that is not hex skips that
                                ' entry.
                                pidIndex = CInt(System.UInt32.Parse(keyString.Substring(pidIndex, 4), System.Globalization.NumberStyles.HexNumber))
                            Catch ex As Exception
                                Continue For
                            End Try

                            Select Case pidIndex
                                Case &H1450
                                    connectionItem = New UsbConnection(GetType(Pribero.Devices.DI145))
                                Case &H1490
                                    connectionItem = New UsbConnection(GetType(Pribero.Devices.DI149))
                                Case &H1550
                                    connectionItem = New UsbConnection(GetType(Pribero.Devices.DI155))
                                Case &H710
                                    connectionItem = New UsbConnection(GetType(Pribero.Devices.DI710))
                                Case &H718
                                    connectionItem = New UsbConnection(GetType(Pribero.Devices.DI718))
                                Case &H719
                                    connectionItem = New UsbConnection(GetType(Pribero.Devices.DI718Bx))
                                Case &H2450
                                    connectionItem = New UsbConnection(GetType(Pribero.Devices.DI245))
                                Case &H8080
                                    connectionItem = New UsbConnection(GetType(Pribero.Devices.DI808))
                                Case Else
                                    connectionItem = Nothing
                                    returnValue.Add(connectionItem)
                            End Select

                            If connectionItem IsNot Nothing Then
                                valueRegKey = regKeyInstalled.OpenSubKey(keyString & "\Device Parameters")
                                ' The first three characters of PortName are replaced with "COM",
                                ' so "COM12" stays "COM12".
                                connectionItem.Port = "COM" & CStr(valueRegKey.GetValue("PortName")).Substring(3)
                                returnValue.Add(connectionItem)

                            End If

                        End If 'If the keystring contains PID_, ex: USB\VID_1234&PID_5678

                    End If 'If the Key string is at least 21 chars and Vendor ID matches

                Next

            Catch ex As Exception
                ' Any failure, such as a missing Device Parameters key, discards every entry
                ' already found for this driver key.
                Return Nothing
            End Try

        Else

            Return Nothing

        End If

        Return returnValue.ToArray


    End Function

    Public Shared Function DiscoverEthernet() As IConnection()
        Try
            ' When DiscoverLocalXPORT returns Nothing, ToArray throws and the catch turns that
            ' into Nothing as well.
            Return DiscoverLocalXPORT.ToArray
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function DiscoverLocalXPORT1() As IConnection()
        Dim sendData() As Byte = {0, 0, 0, &HF6} '&HF6 = 246
        Dim port As Integer = 30718
        Dim strBCIP As String = "255.255.255.255"
        Dim TimeOut As Integer = 10000
        Try
            Dim tmpList As New List(Of IConnection)
            'Send output.
            Dim ucli As New UdpClient
            Dim receivePoint As New IPEndPoint(IPAddress.Any, 0)
            ucli.EnableBroadcast = True
            ucli.Connect(strBCIP, port)
            receivePoint.Address = CType(ucli.Client.LocalEndPoint, IPEndPoint).Address
            receivePoint.Port = CType(ucli.Client.LocalEndPoint, IPEndPoint).Port
            receivePoint.Address = IPAddress.Any
            'Broadcast the message.
            ucli.Send(sendData, sendData.Length)

            'Seek responses waiting for time out to expire
            Dim timer As New Stopwatch
            Dim mils As Long
            Dim tempIP As String
            timer.Restart()
            While timer.ElapsedMilliseconds < TimeOut
                mils = timer.ElapsedMilliseconds
                tempIP = receivePoint.Address.ToString
            End While
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Shared Function DiscoverLocalXPORT() As List(Of IConnection)
        Dim sendData() As Byte = {0, 0, 0, &HF6} '&HF6 = 246
        Try
            Dim tmpList As New List(Of IConnection)
            Dim ucli As New UdpClient
            Dim receivePoint As New IPEndPoint(IPAddress.Any, 0)
            Dim port As Integer = 30718
            Dim strBCIP As String = My.Settings.DiscoveryBroadcastAddress
            Dim _listIPs As New List(Of TCPConnection)
            '////////////////////////////////////////////////////////////////
            'SEARCH AND KEEP ON SEARCHING FOR RESPONSES
            '////////////////////////////////////////////////////////////////


            ucli.EnableBroadcast = True
            ' ReuseAddress has to be set before Bind so the listener thread can bind the same
            ' local port afterwards.
            ucli.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            receivePoint.Address = IPAddress.Any
            receivePoint.Port = 0

            ' Port 0 lets the system pick a free local port; the broadcast goes out from it and
            ' replies come back to it.
            ucli.Client.Bind(receivePoint)

            ucli.Connect(strBCIP, port)

            receivePoint.Address = CType(ucli.Client.LocalEndPoint, IPEndPoint).Address
            Dim TimeOut As Integer = 10000
            receivePoint.Port = CType(ucli.Client.LocalEndPoint, IPEndPoint).Port
            receivePoint.Address = IPAddress.Any

            receivePoint = CType(ucli.Client.LocalEndPoint, IPEndPoint)
            ' The lambda captures receivePoint, which now holds the sender's local endpoint; the
            ' argument passed to Start is not used.
            Dim rxThread As New Thread(Sub(state) Listener(receivePoint, _listIPs))
            ' Background, so a listener still waiting for a reply does not keep the process alive.
            rxThread.IsBackground = True
            rxThread.Start(receivePoint)
            ' Gives the listener time to bind before the broadcast goes out, so early replies are
            ' not missed.
            Thread.Sleep(1000)
            ucli.Send(sendData, sendData.Length)

            'Seek responses waiting for time out to expire
            Dim timer As New Stopwatch
            timer.Restart()
            TimeOut = 1000
            ' Replies are collected for one second after the broadcast; with the pause above,
            ' Ethernet discovery takes at least two seconds.
            While timer.ElapsedMilliseconds < TimeOut
                Thread.Sleep(100)

            End While

            'Seek protocol to make sure we have detected a DI-160 type instrument
            For Each t As TCPConnection In _listIPs
                ' A failure while probing one device only drops that device; the rest are still
                ' probed.
                Try

                    ' Each responder is probed over TCP on port 10001, and only those answering
                    ' the identification request are returned.
                    t.Port = 10001
                    t.Connect()
                    Dim _sendStr As String = ControlChars.NullChar & "A0"
                    t.Write(System.Text.Encoding.ASCII.GetBytes(_sendStr), 0, _sendStr.Length)
                    timer.Restart()
                    ' Waits up to 10 seconds for at least 7 bytes, so each unresponsive device can
                    ' add 10 seconds to discovery.
                    While t.Available < 7 And timer.ElapsedMilliseconds < COMMAND_TIMEOUT
                        Thread.Sleep(10)
                    End While
                    timer.Stop()
                    ' A VB array bound is the upper index, so this buffer is one byte longer than
                    ' what was available; that byte stays zero.
                    Dim _rxbuf(t.Available) As Byte
                    t.Read(_rxbuf, 0, t.Available)

                    'Grab only the data after command bytes can be recognized inside incoming stream
                    Dim isolatedData As Byte() = GetBytesAfterSignature(_rxbuf, System.Text.Encoding.ASCII.GetBytes("A0"), 0, 7)
                    Dim strPacketId As String = System.Text.Encoding.ASCII.GetString(isolatedData)
                    If strPacketId = "PRIBERO" Then
                        _sendStr = ControlChars.NullChar & "A1"
                        t.Write(System.Text.Encoding.ASCII.GetBytes(_sendStr), 0, _sendStr.Length)
                        timer.Restart()
                        While t.Available < 6 And timer.ElapsedMilliseconds < COMMAND_TIMEOUT
                            Thread.Sleep(10)
                        End While
                        ReDim _rxbuf(t.Available)
                        t.Read(_rxbuf, 0, t.Available)

                        'Grab only the data after command bytes can be recognized inside incoming stream
                        isolatedData = GetBytesAfterSignature(_rxbuf, System.Text.Encoding.ASCII.GetBytes("A1"), 0, 4)
                        strPacketId = System.Text.Encoding.ASCII.GetString(isolatedData)
                        'Select the hardware

                        Dim connectionTypeInstance As Type = Nothing
                        ' The second reply carries a four-character model code; any other code
                        ' still yields a connection, with no model type.
                        Select Case strPacketId
                            Case "0710"
                                connectionTypeInstance = GetType(Pribero.Devices.DI710)
                            Case "0718"
                                connectionTypeInstance = GetType(Pribero.Devices.DI718)
                            Case "0719"
                                connectionTypeInstance = GetType(Pribero.Devices.DI718Bx)
                            Case Else
                                connectionTypeInstance = Nothing
                        End Select
                        ' The probe connection is closed before a new TCPConnection with the
                        ' detected model type is stored.
                        t.Disconnect()
                        'Remember this IP/MAC
                        Dim _newMemberOfList As New TCPConnection(connectionTypeInstance)
                        _newMemberOfList.IPAddress = t.IPAddress
                        _newMemberOfList.MACAddress = t.MACAddress
                        ' The stored connection keeps the probe port 10001, not the broadcast
                        ' port.
                        _newMemberOfList.Port = t.Port
                        tmpList.Add(_newMemberOfList)
                        t = Nothing
                    End If

                Catch ex As Exception

                End Try
            Next

            Return tmpList

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' This thread waits for packets issued by multicast socket and returns to original portion of code, can time out
    ''' </summary>
    ''' <param name="ep">IPEndpoint on which incoming packets are received</param>
    ''' <param name="_IPList">List of TCPConnection to which received MAC and IP addresses are added</param>
    ''' <remarks></remarks>
    Private Shared Sub Di161Listener(ByVal ep As IPEndPoint, ByVal _IPList As List(Of TCPConnection))
        Dim DINET161_SIGNATURE() As Byte = {0, 0, 0, 247} '{"0", "0", "0", "247"}
        Try
            While (True)
                Dim _MacStr As String = ""
                Dim client_ep As New IPEndPoint(IPAddress.Any, ep.Port)
                'Create a socket to receive the incoming multicast packet.
                Dim rcv_udp As New UdpClient()
                Dim tempBytes() As Byte
                rcv_udp.Client.SetSocketOption(SocketOptionLevel.Socket,
                                            SocketOptionName.ReuseAddress, True)
                rcv_udp.Client.Bind(ep)
                tempBytes = rcv_udp.Receive(client_ep)
                If tempBytes.Count >= 0 Then
                    Dim datatoConvert() As Byte = GetBytesAfterSignature(tempBytes, DINET161_SIGNATURE, 20, 6)
                    _MacStr = ConvertMacToString(datatoConvert)
                    Dim _itemExists As Boolean = False
                    For Each t As TCPConnection In _IPList
                        If t.MACAddress = _MacStr Then
                            _itemExists = True
                        End If
                    Next
                    If Not _itemExists Then
                        Dim singleConnectionInstance As New TCPConnection(GetType(Pribero.Devices.DI161))

                        singleConnectionInstance.IPAddress = client_ep.Address.ToString
                        singleConnectionInstance.MACAddress = _MacStr
                        _IPList.Add(singleConnectionInstance)
                    End If

                End If
            End While
        Catch ex As Exception
        End Try

    End Sub

    Private Shared Sub Listener(ByVal ep As IPEndPoint, ByVal _IPList As List(Of TCPConnection))
        Dim DINET710_SIGNATURE() As Byte = {0, 0, 0, 247} '{"0", "0", "0", "247"}
        Try
            While (True)
                Dim _MacStr As String = ""
                Dim client_ep As New IPEndPoint(IPAddress.Any, ep.Port)
                'Create a socket to receive the incoming multicast packet.
                Dim rcv_udp As New UdpClient()
                Dim tempBytes() As Byte
                rcv_udp.Client.SetSocketOption(SocketOptionLevel.Socket,
                                            SocketOptionName.ReuseAddress, True)
                rcv_udp.Client.Bind(ep)
                ' Replies come within the two seconds the caller collects them, so a receive that
                ' waits longer throws and ends the listener and its socket.
                rcv_udp.Client.ReceiveTimeout = 2000
                tempBytes = rcv_udp.Receive(client_ep)
                ' Closed at once: sockets bound with ReuseAddress share the replies, so one left
                ' open would take some that nobody reads.
                rcv_udp.Close()
                ' 30 bytes is the smallest reply that can hold the 6-byte hardware address read 20
                ' bytes past the signature.
                If tempBytes.Count >= 30 Then
                    Dim datatoConvert() As Byte = GetBytesAfterSignature(tempBytes, DINET710_SIGNATURE, 20, 6)
                    _MacStr = ConvertMacToString(datatoConvert)
                    Dim _itemExists As Boolean = False
                    ' Replies are keyed by hardware address, so a device that answers more than
                    ' once is listed once.
                    For Each t As TCPConnection In _IPList
                        If t.MACAddress = _MacStr Then
                            _itemExists = True
                        End If
                    Next
                    If Not _itemExists Then
                        Dim singleConnectionInstance As New TCPConnection(GetType(Pribero.Devices.DI710))

                        singleConnectionInstance.IPAddress = client_ep.Address.ToString
                        singleConnectionInstance.MACAddress = _MacStr
                        _IPList.Add(singleConnectionInstance)
                    End If

                End If
            End While
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns subarray of specified length that are directly after finding a signature within an inBuffer. Nothing otherwise
    ''' </summary>
    ''' <param name="inBuffer">Source data buffer</param>
    ''' <param name="signature">Signature to search</param>
    ''' <param name="offset">Starting point after found signature</param>
    ''' <param name="length">Number of bytes that define length of subarray</param>
    ''' <returns>Resulting subarray or Nothing</returns>
    ''' <remarks>The offset and length approach was used so method can be reused</remarks>
    Private Shared Function GetBytesAfterSignature(ByVal inBuffer() As Byte, ByVal signature() As Byte, ByVal offset As Integer, ByVal length As Integer) As Byte()
        Try

            Dim byteIndex As Integer = 0
            Dim byteMatch As Byte = signature(0)
            Dim byteFound As Boolean = False
            Dim Result(length - 1) As Byte

            For index = 0 To inBuffer.Count - 1

                If byteMatch = inBuffer(index) Then
                    byteFound = True
                    byteIndex = byteIndex + 1
                    If byteIndex = signature.Length Then
                        byteIndex = index
                        Exit For
                    End If
                    byteMatch = signature(byteIndex)
                Else
                    'If current signature matching pattern fails then start over from the beginning
                    If byteFound Then
                        byteFound = False
                        byteMatch = signature(0)
                    End If
                End If

            Next
            ' The loop leaves byteIndex on the last signature byte, so data starts offset+1 bytes
            ' later. Signature {0,0,0,247} ending at index 3, with offset 20 and length 6, copies
            ' bytes 24 to 29, so at least 30 bytes are needed.
            byteIndex = byteIndex + offset + 1

            'Sanity check on requested data vs available
            If inBuffer.Count >= byteIndex + length Then
                Buffer.BlockCopy(inBuffer, byteIndex, Result, 0, length)
            Else
                Result = Nothing
            End If

            Return Result

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Formats six bytes as colon-separated hex pairs, so 0, 1, 2, 3, 4, 255 gives
    ''' "00:01:02:03:04:FF". Nothing or fewer than six bytes returns "".
    ''' </summary>
    Private Shared Function ConvertMacToString(ByVal _MacByte() As Byte) As String

        Try
            Dim _macStr As String = ""
            For i = 0 To 4
                _macStr = _macStr & (_MacByte(i).ToString("X2") & ":")
            Next
            _macStr = _macStr & _MacByte(5).ToString("X2")
            Return _macStr
        Catch ex As Exception
            Return ""
        End Try

    End Function


    Public Shared Function DiscoverModel(ByVal model As Type) As IConnection()

        Dim list As New List(Of IConnection)

        ' Every call runs full USB and Ethernet discovery, which takes at least two seconds.
        For Each device In DiscoverAll()
            ' Types must match exactly; a device whose model type derives from model is not
            ' included.
            If device IsNot Nothing AndAlso device.ModelType = model Then
                list.Add(device)
            End If
        Next

        ' No match returns Nothing, not an empty array.
        If list.Count = 0 Then Return Nothing
        Return list.ToArray

    End Function

    Public Shared Function DiscoverSerial(ByVal SerialNumber As String) As IConnection

        For Each connection As IConnection In DiscoverAll()
            If connection.ModelType Is Nothing Then Continue For
            ' The instrument is asked over a probe connection that is closed again, as the
            ' Ethernet probe above does, so the connection returned has not been opened.
            Dim probe As IConnection = connection
            If TypeOf connection Is TCPConnection Then
                Dim tcp As New TCPConnection(connection.ModelType)
                tcp.IPAddress = DirectCast(connection, TCPConnection).IPAddress
                tcp.Port = DirectCast(connection, TCPConnection).Port
                probe = tcp
            End If
            Dim device As Pribero.Devices.IDevice = Activator.CreateInstance(connection.ModelType)
            device.Connection = probe
            probe.Connect()
            Dim found As Boolean = (device.SerialNumber = SerialNumber)
            probe.Disconnect()
            If found Then Return connection
        Next

        Return Nothing

    End Function

End Class
End Namespace
