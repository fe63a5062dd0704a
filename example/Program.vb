''' <summary>
''' Example: Example S VCOM1 in one window and Example C VCOM1 in another. Each prints what
''' arrives and sends every line typed on standard input.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim port As New VirtualSerialPort.VRSerialPort()
        port.Side = args(0)
        port.PortName = args(1)
        AddHandler port.DataReceived, Sub(sender, e) Console.Write(port.ReadExisting())
        port.Open()
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing OrElse Not port.IsOpen
            port.WriteLine(line)
            line = Console.ReadLine()
        Loop
        port.Close()
    End Sub
End Module
