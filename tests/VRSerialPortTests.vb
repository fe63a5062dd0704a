' The port's state is per AppDomain: each test has its own port name, and tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance of this class for each test and disposes it afterwards, so every
''' peer a test opens through Peer is unloaded when that test ends.
''' </summary>
Public Class VRSerialPortTests
    Implements IDisposable

    ''' <summary>
    ''' Holds each domain made by Peer that Leave has not already ended; Dispose unloads whatever
    ''' remains.
    ''' </summary>
    Private ReadOnly domains As New List(Of AppDomain)

    ' Opens a side of the port in an AppDomain of its own, as a peer program would.
    Private Function Peer(side As String, name As String, Optional ByRef domain As AppDomain = Nothing) As VRSerialPort
        Dim library = GetType(VRSerialPort).Assembly
        ' The domain is named from side and port, as "SVCOM102". Its ApplicationBase is the
        ' library's folder so that the new domain can load the same assembly.
        domain = AppDomain.CreateDomain(side & name, Nothing, New AppDomainSetup With {.ApplicationBase = IO.Path.GetDirectoryName(library.Location)})
        domains.Add(domain)
        ' The port is built inside the new domain, so the SharedState it uses belongs to that
        ' domain and not to the test's domain.
        Dim port = CType(domain.CreateInstanceAndUnwrap(library.FullName, GetType(VRSerialPort).FullName), VRSerialPort)
        port.Side = side
        port.PortName = name
        ' The peer is returned already open, so callers get a side that is running.
        port.Open()
        Return port
    End Function

    ' Ends a peer as its program would end.
    Private Sub Leave(domain As AppDomain)
        ' Removing the domain first keeps Dispose from unloading it a second time.
        domains.Remove(domain)
        AppDomain.Unload(domain)
    End Sub

    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        ' The condition is polled every 20 ms for at most 10 seconds, which is about 500 polls.
        Dim limit = Now.AddSeconds(10)
        Do Until condition() OrElse Now > limit
            Thread.Sleep(20)
        Loop
        Assert.True(condition())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each domain In domains
            AppDomain.Unload(domain)
        Next
        ' Lets a C side in the test's own domain see its S side gone before the next test.
        Thread.Sleep(100)
    End Sub

    <Fact>
    Public Sub PortNameSideAndThresholdTakeOnlyWhatTheirRulesAllow()
        ' The port is never opened, so only the property setters are exercised.
        Dim port As New VRSerialPort
        For Each name In {"VCOM1", "VCOM65535"}
            port.PortName = name
            Assert.Equal(name, port.PortName)
        Next
        ' These are rejected for a zero number, a missing V, and a number above 65535.
        For Each name In {"VCOM0", "COM1", "VCOM70000"}
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() port.PortName = name)
        Next
        ' Side is trimmed and upper-cased, so " s " is stored as "S".
        port.Side = " s "
        Assert.Equal("S", port.Side)
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() port.Side = "X")
        port.ReceivedBytesThreshold = 1
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() port.ReceivedBytesThreshold = 0)
        ' The rejected 0 leaves the value that was set before.
        Assert.Equal(1, port.ReceivedBytesThreshold)
    End Sub

    <Fact>
    Public Sub WhatEitherSideWritesArrivesOnTheOther()
        Dim server = Peer("S", "VCOM102")
        Dim client = Peer("C", "VCOM102")
        ' The second pass swaps the writer and the reader, so both directions are checked.
        For Each ends In {({client, server}), ({server, client})}
            ends(0).Write(New Byte() {65, 66}, 0, 2)
            ends(0).Write(New Char() {"c"c, "d"c, "e"c}, 1, 2)
            ends(0).Write("é")
            ends(0).WriteLine("f")
            ' The byte count is 2 for "AB", 2 for "de" (the chars from index 1, count 2), 2 for
            ' the UTF-8 "é", and 3 for "f" plus CrLf, which makes 9.
            WaitFor(Function() ends(1).BytesToRead = 9)
            Assert.Equal("ABdeéf" & vbCrLf, ends(1).ReadExisting())
            ' With no time limit, 6000 bytes pass the 2048-byte output buffer, and the 4096-byte
            ' input buffer takes the rest as it is read.
            Assert.True(Tasks.Task.Run(Sub() ends(0).Write(New Byte(5999) {}, 0, 6000)).Wait(10000))
            Dim received = 0
            WaitFor(Function()
                        ' Each zero byte decodes to one char, so the string lengths add up to the
                        ' byte count.
                        If ends(1).BytesToRead > 0 Then received += ends(1).ReadExisting().Length
                        Return received = 6000
                    End Function)
        Next
    End Sub

    <Fact>
    Public Sub ReadsTakeWhatTheyAskForAndThrowWhereTheyCannot()
        ' This C side is opened in the test's own domain before any S side exists.
        Dim client As New VRSerialPort With {.Side = "C", .PortName = "VCOM103"}
        client.Open()
        client.Write("hold")
        ' With no S side connected, the written bytes stay counted as waiting to be sent.
        Assert.Equal(4, client.BytesToWrite)
        Dim server = Peer("S", "VCOM103")
        WaitFor(Function() server.BytesToRead = 4)
        Assert.Equal(0, client.BytesToWrite)
        ' "é" is two bytes, and each read takes whole characters' bytes around it.
        server.Write("ABCéEéxé" & vbCrLf & "y" & vbCr & "ézé;w")
        WaitFor(Function() client.BytesToRead = 22)
        Dim bytes(2) As Byte
        Assert.Equal(2, client.Read(bytes, 1, 2))
        ' Reading at offset 1 leaves byte 0 untouched.
        Assert.Equal(New Byte() {0, 65, 66}, bytes)
        Dim chars(2) As Char
        ' A count of 3 is met by "C" plus the two bytes of "é", so only 2 chars come back and "E"
        ' stays held.
        Assert.Equal(2, client.Read(chars, 0, 3))
        Assert.Equal("Cé", New String(chars, 0, 2))
        Assert.Equal(AscW("E"c), client.ReadByte())
        ' ReadChar returns 233 and takes both bytes of "é".
        Assert.Equal(AscW("é"c), client.ReadChar())
        Assert.Equal("xé", client.ReadLine())
        ' ReadLine ends at CrLf and also at a lone Cr, and the ending is dropped in both cases.
        Assert.Equal("y", client.ReadLine())
        Assert.Equal("éz", client.ReadTo("é;"))
        ' ReadTo drops "é;" as well, so only the byte for "w" is left.
        Assert.Equal(1, client.BytesToRead)
        Assert.Equal("w", client.ReadExisting())
        client.ReadTimeout = 50
        ' With 50 ms to wait and nothing held, every read throws TimeoutException, ReadExisting
        ' included.
        Assert.Throws(Of TimeoutException)(Function() client.ReadByte())
        Assert.Throws(Of TimeoutException)(Function() client.ReadChar())
        Assert.Throws(Of TimeoutException)(Function() client.ReadLine())
        Assert.Throws(Of TimeoutException)(Function() client.ReadTo(";"))
        Assert.Throws(Of TimeoutException)(Function() client.ReadExisting())
        Assert.Throws(Of ArgumentException)(Function() client.ReadTo(""))
        client.Close()
        ' After Close, both reading and writing throw InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Function() client.ReadExisting())
        Assert.Throws(Of InvalidOperationException)(Sub() client.Write("x"))
    End Sub

    <Fact>
    Public Sub DataReceivedIsRaisedOnceThresholdBytesAreHeld()
        Dim client As New VRSerialPort With {.Side = "C", .PortName = "VCOM104", .ReceivedBytesThreshold = 3}
        Dim raised As Integer
        AddHandler client.DataReceived, Sub(sender, e) raised += 1
        client.Open()
        ' The "?" round trip makes sure the two sides are connected before counting events.
        client.Write("?")
        Dim server = Peer("S", "VCOM104")
        WaitFor(Function() server.BytesToRead = 1)
        server.Write("ab")
        WaitFor(Function() client.BytesToRead = 2)
        Thread.Sleep(100)
        ' Two bytes are below the threshold of 3, so after 100 ms no event has been raised.
        Assert.Equal(0, raised)
        server.Write("c")
        ' The third byte reaches the threshold and raises exactly one event.
        WaitFor(Function() raised = 1)
        ' The threshold is held for the whole domain, so later tests get the default back.
        client.ReceivedBytesThreshold = 1
    End Sub

    <Fact>
    Public Sub DiscardCloseAndOpenAgainDropWhatIsHeld()
        Dim client = Peer("C", "VCOM105")
        client.Write("abc")
        ' "abc" is dropped before any S side exists, so only "xy" is ever sent.
        client.DiscardOutBuffer()
        client.Write("xy")
        Assert.Equal(2, client.BytesToWrite)
        Dim server = Peer("S", "VCOM105")
        WaitFor(Function() server.BytesToRead = 2)
        Assert.Equal("xy", server.ReadExisting())
        server.Write("12")
        WaitFor(Function() client.BytesToRead = 2)
        client.DiscardInBuffer()
        Assert.Equal(0, client.BytesToRead)
        server.Write("34")
        WaitFor(Function() client.BytesToRead = 2)
        ' Calling Open on a port that is already open empties its input, so "34" is gone.
        client.Open()
        Assert.Equal(0, client.BytesToRead)
        client.Close()
        Assert.False(client.IsOpen)
        ' Close and Open take effect on the C side's next polling pass.
        Thread.Sleep(100)
        server.Write("zz")
        Thread.Sleep(100)
        ' The closed C side takes in nothing that is written while it is closed.
        Assert.Equal(0, client.BytesToRead)
        client.Open()
        Thread.Sleep(100)
        server.Write("ok")
        WaitFor(Function() client.BytesToRead = 2)
        ' After reopening, only output written after that point arrives.
        Assert.Equal("ok", client.ReadExisting())
    End Sub

    <Fact>
    Public Sub AnSSideServesEachCSideAndNeedsOneToWrite()
        Dim server = Peer("S", "VCOM106")
        Dim first = Peer("C", "VCOM106")
        first.Write("1")
        WaitFor(Function() server.BytesToRead = 1)
        Dim second = Peer("C", "VCOM106")
        second.Write("2")
        WaitFor(Function() server.BytesToRead = 2)
        ' The S side gathers input from both C sides into one buffer, in the order it arrives.
        Assert.Equal("12", server.ReadExisting())
        server.Write("hi")
        WaitFor(Function() first.BytesToRead = 2 AndAlso second.BytesToRead = 2)
        ' One write from the S side reaches every connected C side.
        Assert.Equal("hi", first.ReadExisting())
        Assert.Equal("hi", second.ReadExisting())
        ' Output written quickly, one byte at a time, reaches each C side whole and does not stall.
        Dim burst = Tasks.Task.Run(Sub()
                                       For i = 1 To 2000
                                           server.Write("x")
                                       Next
                                   End Sub)
        ' The 2000 one-byte writes must all finish within 20 seconds.
        Assert.True(burst.Wait(20000))
        WaitFor(Function() first.BytesToRead = 2000 AndAlso second.BytesToRead = 2000)
        Dim lone = Peer("S", "VCOM107")
        ' An S side with no C side connected throws TimeoutException on Write.
        Assert.Throws(Of TimeoutException)(Sub() lone.Write("x"))
    End Sub

    <Fact>
    Public Sub ACSideWithNoSSideClosesAfterTheConnectTimeout()
        Dim started = Now
        ' In the test's own domain: Mono fails to unload a domain that shows a MsgBox.
        Dim client As New VRSerialPort With {.Side = "C", .PortName = "VCOM108"}
        client.Open()
        Assert.True(client.IsOpen)
        ' The port first reports open and then closes by itself, with the upper bound set by the
        ' 10-second limit in WaitFor.
        WaitFor(Function() Not client.IsOpen)
        ' The close comes no sooner than 3 seconds after Open.
        Assert.True((Now - started).TotalSeconds >= 3)
    End Sub

    <Fact>
    Public Sub ACSideReportsClosedWhenItsSSideIsGone()
        Dim serverDomain As AppDomain = Nothing
        Dim server = Peer("S", "VCOM109", serverDomain)
        Dim client = Peer("C", "VCOM109")
        client.Write("?")
        WaitFor(Function() server.BytesToRead = 1)
        ' Unloading the S side's domain ends it without calling Close.
        Leave(serverDomain)
        WaitFor(Function() Not client.IsOpen)
    End Sub

    <Fact>
    Public Sub AnSSideClosesWhenItsLastCSideIsGoneAndServesNewOnesAfterOpen()
        Dim server = Peer("S", "VCOM110")
        ' Ten rounds check that the S side can be reopened again and again.
        For i = 1 To 10
            Dim clientDomain As AppDomain = Nothing
            Dim client = Peer("C", "VCOM110", clientDomain)
            client.WriteLine("up" & i)
            WaitFor(Function() server.BytesToRead > 0)
            Assert.Equal("up" & i, server.ReadLine())
            server.Write("down")
            WaitFor(Function() client.BytesToRead = 4)
            client.Write("left")
            WaitFor(Function() server.BytesToRead = 4)
            Leave(clientDomain)
            WaitFor(Function() Not server.IsOpen)
            ' The "left" bytes read earlier are dropped when the S side closes, so both counts are
            ' zero.
            Assert.Equal(0, server.BytesToRead + server.BytesToWrite)
            server.Open()
        Next
    End Sub

    <Fact>
    Public Sub ACSideFindsItsSSideByThisMachinesName()
        Dim server = Peer("S", "VCOM111")
        ' Here the S side is found by this machine's name instead of the default host.
        Dim client As New VRSerialPort With {.Side = "C", .PortName = "VCOM111", .ServerHostName = Environment.MachineName}
        client.Open()
        client.WriteLine("named")
        WaitFor(Function() server.BytesToRead = 7)
        Assert.Equal("named", server.ReadLine())
    End Sub
End Class
