Imports System.Reflection
Imports System.Threading

''' <summary>
''' The rings of 1,000,000 scans every channel keeps, and the interleaved one a device keeps: a
''' reader that has fallen laps behind, a read across the ring's end, and a run that goes past the
''' end of every ring.
''' </summary>
Public Class RingTests

    ''' <summary>
    ''' The field of target called name, in any case, from its own class before its base classes.
    ''' </summary>
    Private Shared Function Field(ByVal target As Object, ByVal name As String) As FieldInfo
        Dim type As Type = target.GetType
        While type.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.IgnoreCase Or BindingFlags.DeclaredOnly) Is Nothing
            type = type.BaseType
        End While
        Return type.GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.IgnoreCase Or BindingFlags.DeclaredOnly)
    End Function

    Private Shared Sub SetRing(ByVal target As Object, ByVal head As Integer, ByVal tail As Integer, ByVal previousWrap As Integer, ByVal currentWrap As Integer)
        Field(target, "_headIndex").SetValue(target, head)
        Field(target, If(TypeOf target Is IDevice, "_interleavedTailIndex", "_tailIndex")).SetValue(target, tail)
        Field(target, "_previousWrapCount").SetValue(target, previousWrap)
        Field(target, "_currentWrapCount").SetValue(target, currentWrap)
    End Sub

    ''' <summary>
    ''' A channel of type kind on a new device of type model: one it has, or one it changes to.
    ''' </summary>
    Private Shared Function ChannelOf(ByVal model As Type, ByVal kind As Type) As IIn
        Dim device As IDevice = Activator.CreateInstance(model)
        If Not device.Channels.Any(Function(c) c.GetType Is kind) Then device.ChangeChannelType(0, kind)
        Return device.Channels.First(Function(c) c.GetType Is kind)
    End Function

    ''' <summary>
    ''' Two laps behind, a read of 5 that stops short of the ring's end leaves the tail past the
    ''' head, one lap behind it: the rest of the ring stays unread. A read of 12 with 10 up to and
    ''' past the end copies those, then the 2 the writer adds while it waits, each in its place.
    ''' </summary>
    <Theory>
    <InlineData(GetType(DI145), GetType(DI145AnalogVoltageIn))>
    <InlineData(GetType(DI145), GetType(DI145DigitalIn))>
    <InlineData(GetType(DI149), GetType(DI149AnalogVoltageIn))>
    <InlineData(GetType(DI149), GetType(DI149DigitalIn))>
    <InlineData(GetType(DI149), GetType(DI149CounterIn))>
    <InlineData(GetType(DI149), GetType(DI149FrequencyIn))>
    <InlineData(GetType(DI155), GetType(DI155AnalogVoltageIn))>
    <InlineData(GetType(DI155), GetType(DI155DigitalIn))>
    <InlineData(GetType(DI155), GetType(DI155CounterIn))>
    <InlineData(GetType(DI155), GetType(DI155FrequencyIn))>
    <InlineData(GetType(DI245), GetType(DI245AnalogVoltageIn))>
    <InlineData(GetType(DI245), GetType(DI245ThermocoupleIn))>
    <InlineData(GetType(DI245), GetType(DI245DigitalIn))>
    <InlineData(GetType(DI710), GetType(DI710AnalogVoltageIn))>
    <InlineData(GetType(DI710), GetType(DI710Digital))>
    <InlineData(GetType(DI718), GetType(DI718AnalogVoltageIn))>
    <InlineData(GetType(DI718), GetType(DI718Digital))>
    <InlineData(GetType(DI718Bx), GetType(DI718BxAnalogVoltageIn))>
    <InlineData(GetType(DI718Bx), GetType(DI718BxDigital))>
    Public Sub ChannelReadsKeepTheirPlace(ByVal model As Type, ByVal kind As Type)
        Dim channel As IIn = ChannelOf(model, kind)
        Dim ring() As Short = Field(channel, "_channelBuffer").GetValue(channel)
        For index As Integer = 0 To 11
            ring((999995 + index) Mod 1000000) = CShort(101 + index)
        Next

        SetRing(channel, 3, 0, 0, 2)
        Dim five(4) As Short
        Assert.Equal(5, channel.GetData(five, 0, 5))
        Assert.Equal(New Short() {106, 107, 108, 109, 110}, five)
        Assert.Equal(1000000 - (5 - 3), channel.Available)

        SetRing(channel, 5, 999995, 0, 1)
        Dim twelve(11) As Short
        Dim read = Tasks.Task.Run(Function() channel.GetData(twelve, 0, 12))
        Thread.Sleep(200)
        Field(channel, "_headIndex").SetValue(channel, 7)
        Assert.True(read.Wait(5000), "the read did not end")
        Assert.Equal(12, read.Result)
        Assert.Equal(Enumerable.Range(101, 12).Select(Function(value) CShort(value)), twelve)
    End Sub

    ''' <summary>
    ''' The DI-718Bx reads its interleaved ring itself: two laps behind, a read that leaves the
    ''' tail past the head keeps the rest of the ring unread.
    ''' </summary>
    <Fact>
    Public Sub DI718BxInterleavedReadKeepsItsLap()
        Dim device As New DI718Bx()
        Field(device, "_channelsEnabled").SetValue(device, 1)
        Field(device, "_DataBuffer").SetValue(device, New Short(999999) {})
        SetRing(device, 3, 0, 0, 2)
        Dim five(4) As Short
        device.GetInterleavedData(five, 0, 5)
        Assert.Equal(1000000 - 2, device.NumberOfScansAvailable)
    End Sub

    ''' <summary>
    ''' A run whose rings are set, after its first scan, two scans short of their end with every
    ''' channel's ring full goes on past the end: once the device has wrapped, each enabled
    ''' channel's head is in step with the device's, its tail is inside its ring, and it has taken
    ''' the device's wrap.
    ''' </summary>
    <Theory>
    <InlineData("DI-145", 0, New Integer() {0, 1, 4})>
    <InlineData("DI-149", 0, New Integer() {0, 8, 9, 10})>
    <InlineData("DI-155", 0, New Integer() {0, 4, 5, 6})>
    <InlineData("DI-245", 0, New Integer() {0, 1, 4})>
    <InlineData("DI-808", 0, New Integer() {0, 1, 8})>
    <InlineData("DI-710", 17121, New Integer() {0, 1, 16})>
    <InlineData("DI-161", 17122, New Integer() {0, 1, 16})>
    <InlineData("DI-718", 17123, New Integer() {0, 1, 8})>
    <InlineData("DI-718Bx", 17124, New Integer() {0, 1, 16})>
    Public Sub RunGoesPastTheEndOfEveryRing(ByVal model As String, ByVal port As Integer, ByVal slots() As Integer)
        Dim name As String = model.Replace("-", "")
        Using standIn As StandIn = If(port = 0, StandIn.OnPty(model, "SN000001", 1, 2, 3, 4), StandIn.OnTcp(model, port, "SN000001", 1, 2, 3))
            Dim device As IDevice = standIn.Attach(Of IDevice)(Activator.CreateInstance(GetType(IDevice).Assembly.GetType("Pribero.Devices." & name)), port)
            Dim thermocouple As Type = GetType(IDevice).Assembly.GetType("Pribero.Channels." & name & "ThermocoupleIn")
            If thermocouple IsNot Nothing Then device.ChangeChannelType(1, thermocouple)
            Dim channels As List(Of IChannel) = slots.Select(Function(slot) device.Channels(slot)).ToList
            channels.ForEach(Sub(channel) channel.Enabled = True)
            Dim seeded As Boolean = False
            Dim head As Integer
            Dim rings As New List(Of Integer())
            Dim wrapped As New ManualResetEventSlim
            AddHandler device.NewData,
                Sub()
                    If Not seeded Then
                        SyncLock device
                            SetRing(device, 999998 * channels.Count, 0, 0, 0)
                            channels.ForEach(Sub(channel) SetRing(channel, 999998, 999999, -1, 0))
                        End SyncLock
                        seeded = True
                    ElseIf Not wrapped.IsSet AndAlso CInt(Field(device, "_currentWrapCount").GetValue(device)) = 1 Then
                        head = Field(device, "_headIndex").GetValue(device)
                        For Each channel As IChannel In channels
                            rings.Add({"_headIndex", "_tailIndex", "_currentWrapCount"}.Select(Function(ring) CInt(Field(channel, ring).GetValue(channel))).ToArray)
                        Next
                        wrapped.Set()
                    End If
                End Sub
            StandIn.StartAndWait(device)
            Assert.True(wrapped.Wait(10000), "no wrap")
            device.Stop()

            For Each ring() As Integer In rings
                Assert.Equal(head \ channels.Count, ring(0))
                Assert.InRange(ring(1), 0, 999999)
                Assert.Equal(1, ring(2))
            Next
        End Using
    End Sub

End Class
