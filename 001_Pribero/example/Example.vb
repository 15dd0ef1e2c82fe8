Imports System.Threading
Imports Pribero.Channels
Imports Pribero.Connections
Imports Pribero.Devices

''' <summary>
''' The library's short example: reads scans from one instrument through IDevice.
'''   Example MODEL PORT-OR-HOST:PORT [SCANS]   e.g. DI-245 /tmp/di245 5, or DI-710 127.0.0.1:10001
'''   Example discover                         lists what discovery finds
''' </summary>
Module Example

    Function Main(ByVal args() As String) As Integer
        If args.Length = 1 AndAlso args(0) = "discover" Then
            For Each connection As IConnection In Discovery.DiscoverAll()
                Dim tcp As TCPConnection = TryCast(connection, TCPConnection)
                If tcp IsNot Nothing Then
                    Console.WriteLine("{0} at {1}:{2} ({3})", connection.Model, tcp.IPAddress, tcp.Port, tcp.MACAddress)
                Else
                    Console.WriteLine("{0} on {1}", connection.Model, DirectCast(connection, UsbConnection).Port)
                End If
            Next
            Return 0
        End If
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Example MODEL PORT-OR-HOST:PORT [SCANS] | Example discover")
            Return 2
        End If

        ' Hyphens are dropped and the lookup ignores case, so "DI-245" finds
        ' Pribero.Devices.DI245; an unknown model throws instead of returning Nothing.
        Dim modelType As Type = GetType(IDevice).Assembly.GetType("Pribero.Devices." & args(0).Replace("-", ""), True, True)
        Dim scans As Integer = If(args.Length > 2, CInt(args(2)), 5)
        Dim device As IDevice = Activator.CreateInstance(modelType)
        Dim address() As String = args(1).Split(":"c)
        If address.Length = 2 Then
            Dim tcp As New TCPConnection(modelType)
            tcp.IPAddress = address(0)
            tcp.Port = CInt(address(1))
            device.Connection = tcp
        Else
            Dim usb As New UsbConnection(modelType)
            usb.Port = args(1)
            device.Connection = usb
        End If
        ' Every model has its own Connect and Disconnect, outside IDevice.
        Dim model As Object = device
        ' Connect is called late-bound through Object because it is not part of IDevice.
        model.Connect()
        Console.WriteLine("{0} serial number {1}", device.Connection.Model, device.SerialNumber)

        Dim inputs As New List(Of IAnalogVoltage)
        For Each channel As IChannel In device.Channels
            ' Only the first two analog voltage channels, in the order Channels yields them, are
            ' enabled and read.
            If inputs.Count < 2 AndAlso TypeOf channel Is IAnalogVoltage Then
                channel.Enabled = True
                inputs.Add(channel)
            End If
        Next
        Dim newData As New ManualResetEventSlim
        AddHandler device.NewData, Sub(sender, e) newData.Set()
        device.Start()
        ' The result of Wait is ignored, so after 10 seconds without NewData the code goes on and
        ' reads anyway.
        newData.Wait(10000)

        ' There is one Short per enabled input per scan, so 5 scans of 2 inputs need 10 elements.
        Dim counts(scans * inputs.Count - 1) As Short
        device.GetInterleavedData(counts, 0, scans)
        For scan As Integer = 0 To scans - 1
            Dim line As String = "scan " & scan & ":"
            For slot As Integer = 0 To inputs.Count - 1
                ' Data is interleaved scan by scan, so with 2 inputs, scan 3 slot 1 sits at index
                ' 3 * 2 + 1 = 7.
                Dim count As Short = counts(scan * inputs.Count + slot)
                Dim volts() As Double = inputs(slot).ConvertToVolts(Of Short, Double)(New Short() {count})
                line &= String.Format("  ch{0} {1} counts {2:F4} V", inputs(slot).Number, count, volts(0))
            Next
            Console.WriteLine(line)
        Next
        ' Acquisition is stopped before the model is disconnected.
        device.Stop()
        model.Disconnect()
        Return 0
    End Function

End Module
