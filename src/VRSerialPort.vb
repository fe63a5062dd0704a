Imports System.ComponentModel
Imports System.IO.Pipes
Imports System.IO.Ports
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading
Imports System.Net

''' <summary>
''' Serial-port-like component whose bytes travel over two named pipes per port, PortName &amp;
''' "TXD" and PortName &amp; "RXD". The S side hosts the pipes and the C side connects to them.
''' </summary>
Public Class VRSerialPort
    Inherits SerialPort

    Dim mPortName As String = "VCOM1"
    Dim mSide As String = "C"
    Dim mISOpen As Boolean = False
    ''' <summary>
    ''' numThreads is Shared and already 8 when an instance allocates this array, giving slots 0 to
    ''' 7, one listener each.
    ''' </summary>
    Dim servers(numThreads - 1) As Thread
    Dim client As Thread
    Dim mServerUseIPAddress As Boolean
    ''' <summary>
    ''' After Trim a blank name means the local machine, ".", in ClientThread.
    ''' </summary>
    Dim mServerHostName As String = " "
    ''' <summary>
    ''' Used only when mServerUseIPAddress is True.
    ''' </summary>
    Dim mServerIPAddress As String = "127.0.0.1"
    Dim _BaudRate As Object
    Dim _DataBits As Object
    Dim _DiscardNull As Object
    Dim _DtrEnable As Object
    Dim _Handshake As Object
    Dim _Parity As Object
    Dim _ParityReplace As Object
    Dim _RtsEnable As Object
    Dim _StopBits As Object
    ''' <summary>
    ''' Also the maximum instance count of each pipe, so every server thread can hold one instance
    ''' of both pipes at the same time.
    ''' </summary>
    Shared numThreads As Integer = 8

#Region "Disable unimplemented properties and events"
    ''' <summary>
    ''' Line settings are shadowed as Object and hidden from designer and editor. Their values are
    ''' only stored; nothing in this class reads them.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Property BaudRate As Object
        Get
            Return _BaudRate
        End Get
        Set(value As Object)
            _BaudRate = value
        End Set
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Property DataBits As Object
        Get
            Return _DataBits
        End Get
        Set(value As Object)
            _DataBits = value
        End Set
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Property DiscardNull As Object
        Get
            Return _DiscardNull
        End Get
        Set(value As Object)
            _DiscardNull = value
        End Set
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Property DtrEnable As Object
        Get
            Return _DtrEnable
        End Get
        Set(value As Object)
            _DtrEnable = value
        End Set
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Property Handshake As Object
        Get
            Return _Handshake
        End Get
        Set(value As Object)
            _Handshake = value
        End Set
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Property Parity As Object
        Get
            Return _Parity
        End Get
        Set(value As Object)
            _Parity = value
        End Set
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Property ParityReplace As Object
        Get
            Return _ParityReplace
        End Get
        Set(value As Object)
            _ParityReplace = value
        End Set
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Property RtsEnable As Object
        Get
            Return _RtsEnable
        End Get
        Set(value As Object)
            _RtsEnable = value
        End Set
    End Property
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Property StopBits As Object
        Get
            Return _StopBits
        End Get
        Set(value As Object)
            _StopBits = value
        End Set
    End Property
    ''' <summary>
    ''' Shadowed and never raised by this class.
    ''' </summary>
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Event ErrorReceived(sender As Object, e As SerialErrorReceivedEventArgs)
    <Browsable(False), EditorBrowsable(EditorBrowsableState.Never), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Shadows Event PinChanged(sender As Object, e As SerialPinChangedEventArgs)

#End Region

    ''' <summary>
    ''' Raised on the server or client polling thread, not on the caller's thread. A slow handler
    ''' delays further events and disconnect detection.
    ''' </summary>
    <Description("Raise each time when data is received from the virtual Serial Port")> _
    Public Shadows Event DataReceived(sender As Object, e As SerialDataReceivedEventArgs)

    <Description("Opens a new virtual serial port connection")> _
    Overloads Sub Open()
        ' Cleared first so a failed validation leaves the port reported as closed.
        mISOpen = False
        'opening a virtual serial port connection will clear any existing data in the input and output data buffers
        Dim argRangeException As New ArgumentOutOfRangeException
        Dim i As Integer
        'Check to PortName and Side before opening a virtual serial port connection
        If Trim(mPortName) = "" OrElse Trim(mPortName).Substring(0, 4).ToUpper() <> "VCOM" Then
            Throw argRangeException
        End If
        'Open a virtual serial port connection
        ReDim InputDataBuffer(Me.ReadBufferSize - 1)
        ReDim OutputDataBuffer(Me.WriteBufferSize - 1)
        index4InputDataBuffer = 0
        index4OutputDataBuffer = 0
        ' The S side starts numThreads listeners, each serving one client connection at a time.
        If mSide = "S" Then
            mISOpen = True
            For i = 0 To numThreads - 1
                ' Server threads never return, because they loop back to Create1. After Close and
                ' Open the live ones are kept, and only empty or dead slots get a new thread.
                If servers(i) Is Nothing Then
                    servers(i) = New Thread(AddressOf ServerThread)
                    servers(i).IsBackground = True
                    servers(i).Start()
                ElseIf Not servers(i).IsAlive Then
                    servers(i) = New Thread(AddressOf ServerThread)
                    servers(i).IsBackground = True
                    servers(i).Start()
                End If
            Next
        ElseIf mSide = "C" Then
            mISOpen = True
            ' The client thread ends when connecting fails or the link drops, so a dead thread is
            ' replaced.
            If client Is Nothing Then
                client = New Thread(AddressOf ClientThread)
                client.IsBackground = True
                client.Start()
            ElseIf Not client.IsAlive Then
                client = New Thread(AddressOf ClientThread)
                client.IsBackground = True
                client.Start()
            End If
        Else
            Throw argRangeException
        End If
        Exit Sub
    End Sub

    ''' <summary>
    ''' Close stops no thread and keeps the pipes connected. The polling loops see mISOpen False and
    ''' set Cancel on both workers, and a later Open lifts it again.
    ''' </summary>
    <Description("Close virtual serial port connection")> _
    Overloads Sub Close()
        'Closing a virtual serial port connection
        'will clear any existing data in the input and output data buffers
        mISOpen = False
        index4InputDataBuffer = 0
        index4OutputDataBuffer = 0
        ' Reset so that the next S side Write does not wait on a count left from before Close, and
        ' no writer thread takes the next output for one it has sent.
        CountTransmitting4S = 0
        RoundTransmitting4S += 1
    End Sub

    <Description("Virtual serial port is S side (Server) or C side (Client), please enter S or C")> _
    Property Side As String
        Get
            Return mSide
        End Get
        Set(value As String)
            Dim argRangeException As New ArgumentOutOfRangeException
            ' Case and surrounding spaces are ignored: " s " is stored as "S". A Nothing value
            ' fails on ToUpper before this check.
            If Trim(value.ToUpper) <> "S" AndAlso Trim(value.ToUpper) <> "C" Then
                Throw argRangeException
            End If
            mSide = Trim(value.ToUpper)
        End Set
    End Property

    <Description("Numbers of bytes required to be available before the Read event is fired")> _
    Public Shadows Property ReceivedBytesThreshold As Integer
        Get
            Return mReceivedBytesThreshold
        End Get
        Set(value As Integer)
            Dim argRangeException As New ArgumentOutOfRangeException
            ' The threshold must be at least 1.
            If value <= 0 Then
                Throw argRangeException
            End If
            mReceivedBytesThreshold = value
        End Set
    End Property

    <Description("The name of the Virtual serial port, it must be VCOM1, VCOM2,...")> _
    Property PortName As String
        Get
            Return mPortName
        End Get
        Set(value As String)
            Dim argRangeException As New ArgumentOutOfRangeException
            ' Accepted names are "VCOM" followed by a number from 1 to 65535, as parsed by
            ' Convert.ToUInt16. "VCOM", "VCOM0", "VCOMx" and "VCOM70000" are all rejected.
            If Trim(value) = "" OrElse Trim(value).Substring(0, 4).ToUpper() <> "VCOM" Then
                Throw argRangeException
            End If
            'value may be "VCOM?",  ? is a non-zero integer represents the virtual serial port being opened
            Try
                Dim i As UInt16 = Convert.ToUInt16(Trim(value).Substring(4))
                If i = 0 Then
                    Throw argRangeException
                End If
            Catch e As Exception
                Throw argRangeException
            End Try
            mPortName = value
        End Set
    End Property

    <Description("The host name of the S side's machine; blank means this machine")> _
    Property ServerHostName As String
        Get
            Return mServerHostName
        End Get
        Set(value As String)
            mServerHostName = value
        End Set
    End Property

    <Description("Find the S side's machine by ServerIPAddress instead of ServerHostName")> _
    Property ServerUseIPAddress As Boolean
        Get
            Return mServerUseIPAddress
        End Get
        Set(value As Boolean)
            mServerUseIPAddress = value
        End Set
    End Property

    <Description("The IP address of the S side's machine, used when ServerUseIPAddress is True")> _
    Property ServerIPAddress As String
        Get
            Return mServerIPAddress
        End Get
        Set(value As String)
            mServerIPAddress = value
        End Set
    End Property

    <Description("Get a value indicating the open or closed status of the Virtual Serial port")> _
    ReadOnly Property IsOpen As Boolean
        Get
            Return mISOpen
        End Get
    End Property

    <Description("Gets the number of bytes of data in receive buffer")> _
    ReadOnly Property BytesToRead() As Integer
        Get
            ' Buffered data always starts at index 0, because every read shifts the remainder
            ' down.
            Return index4InputDataBuffer
        End Get
    End Property


    <Description("Gets the number of bytes of data in sender buffer")> _
    ReadOnly Property BytesToWrite() As Integer
        Get
            Return index4OutputDataBuffer
        End Get
    End Property

    <Description("Discards data from the serial driver's receiver buffer")> _
    Sub DiscardInBuffer()
        index4InputDataBuffer = 0
    End Sub

    <Description("Discards data from the serial driver's transmit buffer")> _
    Sub DiscardOutBuffer()
        index4OutputDataBuffer = 0
        ' As in Close.
        CountTransmitting4S = 0
        RoundTransmitting4S += 1
    End Sub

    <Description("Reads a number of bytes from the virtual serial port input buffer and writes those bytes into a byte array at the spcified offset")> _
    Overloads Function Read(Buffer As Byte(), offset As Integer, count As Integer) As Integer
        'Read (Buffer As Byte(), offset As Integer, count As Integer) As Integer
        'full namespace is Read(Buffer As System.Byte(), offset As System.Int32, count As System.Int32) As System.Int32

        'Read a number of bytes from the input buffer and writes those bytes into a byte array at the spcified offset
        If mISOpen = False Then Throw New InvalidOperationException
        Dim i As Integer
        ' This never waits: an empty buffer returns 0. Example: with 10 bytes buffered and count
        ' 4, bytes 0-3 are copied, bytes 4-9 move to 0-5, and 6 remain.
        SyncLock RxdBlock
            Read = index4InputDataBuffer
            If index4InputDataBuffer = 0 Then
                Read = 0
                ' Leaving the SyncLock block by GoTo still releases RxdBlock.
                GoTo Exit1
            ElseIf index4InputDataBuffer > count Then
                For i = 0 To count - 1
                    Buffer(offset + i) = InputDataBuffer(i)
                Next
                Read = count
                For i = count To index4InputDataBuffer - 1
                    InputDataBuffer(i - count) = InputDataBuffer(i)
                Next
                index4InputDataBuffer = index4InputDataBuffer - count
            Else
                For i = 0 To index4InputDataBuffer - 1
                    Buffer(offset + i) = InputDataBuffer(i)
                Next
                index4InputDataBuffer = 0
            End If
        End SyncLock
Exit1:
    End Function

    <Description("Reads a number of characters from the virtual serial port input buffer and writes those bytes into a byte array at the spcified offset")> _
    Overloads Function Read(Buffer As Char(), offset As Integer, count As Integer) As Integer
        'Read (Buffer As Char(), offset As Integer, count As Integer) As Integer
        'full namespace is Read(Buffer As System.Char(), offset As System.Int32, count As System.Int32) As System.Int32

        'reads a number of characters from the input buffer and writes those bytes into a character array at the spcified offset
        If mISOpen = False Then Throw New InvalidOperationException
        ' count limits the bytes taken; the characters they decode to are returned and counted.
        Dim bytes(count - 1) As Byte
        Dim chars() As Char
        Dim readcount As Integer
        readcount = Me.Read(bytes, 0, count)
        If readcount = 0 Then
            Return 0
        End If
        chars = System.Text.Encoding.UTF8.GetChars(bytes, 0, readcount)
        For i As Integer = 0 To chars.Length - 1
            Buffer(i + offset) = chars(i)
        Next
        Return chars.Length
    End Function

    <Description("Synchronously read one byte from the virtual serial port input buffer")> _
    Function ReadByte() As Integer
        'synchronously read one byte from the input buffer.
        If mISOpen = False Then Throw New InvalidOperationException
        Dim rtnValue As Integer = -1
        ' The wait polls without sleeping. With a finite timeout the limit is in milliseconds:
        ' ReadTimeout 500 gives up after 5,000,000 ticks.
        If Me.ReadTimeout = InfiniteTimeout Then
            Do
            Loop Until index4InputDataBuffer <> 0
        Else
            Dim starttime As Long = Now.Ticks
            Do Until index4InputDataBuffer <> 0 OrElse (Now.Ticks - starttime) / TimeSpan.TicksPerMillisecond >= Me.ReadTimeout
            Loop
            If index4InputDataBuffer = 0 Then Throw New TimeoutException
        End If
        Dim i As Integer
        SyncLock RxdBlock
            ' -1 is returned only if the buffer was emptied between the wait and taking the lock.
            If index4InputDataBuffer > 0 Then
                rtnValue = InputDataBuffer(0)
                For i = 0 To index4InputDataBuffer - 2
                    InputDataBuffer(i) = InputDataBuffer(i + 1)
                Next
                index4InputDataBuffer = index4InputDataBuffer - 1
            End If
        End SyncLock
        Return rtnValue
    End Function

    <Description("Synchronously read one character from the virtual serial port input buffer")> _
    Function ReadChar() As Integer
        'synchronously read one single character from the input buffer.
        If mISOpen = False Then Throw New InvalidOperationException
        Dim ln As String
        Dim i As Integer
        Dim oneChar() As Char
        Dim starttime As Long
        If Me.ReadTimeout = InfiniteTimeout Then
            Do
            Loop Until index4InputDataBuffer <> 0
        Else
            starttime = Now.Ticks
            Do Until index4InputDataBuffer <> 0 OrElse (Now.Ticks - starttime) / TimeSpan.TicksPerMillisecond >= Me.ReadTimeout
            Loop
            If index4InputDataBuffer = 0 Then Throw New TimeoutException
        End If
        If index4InputDataBuffer > 0 Then
Read1:
            Try
                ln = System.Text.Encoding.UTF8.GetString(InputDataBuffer, 0, index4InputDataBuffer)
            Catch e As Exception
                ' A decoding failure is retried until ReadTimeout runs out and is then reported as
                ' TimeoutException.
                If Me.ReadTimeout = InfiniteTimeout OrElse (Now.Ticks - starttime) / TimeSpan.TicksPerMillisecond < Me.ReadTimeout Then
                    GoTo Read1
                Else
                    Throw New TimeoutException
                End If
            End Try
            SyncLock RxdBlock
                oneChar = ln.ToCharArray()
                ' The bytes removed equal the UTF-8 length of the first character: "A" removes 1
                ' byte, "é" removes 2.
                i = System.Text.Encoding.UTF8.GetByteCount(oneChar, 0, 1)
                For j As Integer = 0 To index4InputDataBuffer - i - 1
                    InputDataBuffer(j) = InputDataBuffer(j + i)
                Next
                index4InputDataBuffer = index4InputDataBuffer - i
            End SyncLock
        End If
        ' AscW gives the UTF-16 code unit of the character.
        Return AscW(oneChar(0))
    End Function

    <Description("Read all immediately available bytes, based on the encoding from the virtual serial port input buffer")> _
    Function ReadExisting() As String
        'Read all immediately available bytes, based on the encoding, in both the stream and the input buffer of the SerialPort object.
        Dim ln As String
        If mISOpen = False Then Throw New InvalidOperationException
        ' An empty buffer throws TimeoutException here rather than returning "".
        If index4InputDataBuffer = 0 Then Throw New TimeoutException
        SyncLock RxdBlock
            ln = System.Text.Encoding.UTF8.GetString(InputDataBuffer, 0, index4InputDataBuffer)
            index4InputDataBuffer = 0
        End SyncLock
        Return ln
    End Function

    <Description("Reads up to NewLine value from the virtual serial port input buffer")> _
    Function ReadLine() As String
        'reads up to NewLine value in the input buffer
        If mISOpen = False Then Throw New InvalidOperationException
        Dim errRead As New TimeoutException
        Dim startpos As Integer
        Dim ln As String = ""
        Dim i, j As Integer
        If Me.ReadTimeout = InfiniteTimeout Then
            Do
            Loop Until index4InputDataBuffer <> 0
        Else
            Dim starttime As Long = Now.Ticks
            Do Until index4InputDataBuffer <> 0 OrElse (Now.Ticks - starttime) / TimeSpan.TicksPerMillisecond >= Me.ReadTimeout
            Loop
            If index4InputDataBuffer = 0 Then Throw errRead
        End If
        SyncLock RxdBlock
            If index4InputDataBuffer > 0 Then
                ln = System.Text.Encoding.UTF8.GetString(InputDataBuffer, 0, index4InputDataBuffer)
                ' Only CR ends a line, and a directly following LF is dropped too. Example: buffer
                ' "AB" CR LF "CD" (6 bytes) gives startpos 3 and returns "AB". Bytes from index 4
                ' move down, leaving "CD" (6 - 3 - 1 = 2).
                startpos = InStr(ln, ControlChars.Cr)
                ' With no CR buffered the call returns "" at once and keeps the data for a later
                ' call.
                If startpos = 0 Then
                    ' return nothing
                    ln = ""
                Else
                    ln = ln.Substring(0, startpos - 1)
                    ' From here startpos is the byte position of CR, which differs once ln holds a
                    ' character of more than one byte.
                    startpos = System.Text.Encoding.UTF8.GetByteCount(ln) + 1
                    ' When CR is the last buffered byte, the whole buffer is consumed.
                    If index4InputDataBuffer > startpos Then
                        'Filtering 10 when 13 followed by 10
                        If InputDataBuffer(startpos) = 10 Then
                            If index4InputDataBuffer >= startpos + 1 + 1 Then
                                For j = startpos + 1 To index4InputDataBuffer - 1
                                    InputDataBuffer(j - startpos - 1) = InputDataBuffer(j)
                                Next
                                index4InputDataBuffer = index4InputDataBuffer - startpos - 1
                            Else
                                index4InputDataBuffer = 0
                            End If
                        Else
                            ' CR not followed by LF: "AB" CR "CD" gives startpos 3, the shift
                            ' starts at index 3, and 2 bytes remain.
                            If index4InputDataBuffer >= startpos + 1 Then
                                For i = startpos To index4InputDataBuffer - 1
                                    InputDataBuffer(i - startpos) = InputDataBuffer(i)
                                Next
                                index4InputDataBuffer = index4InputDataBuffer - startpos
                            Else
                                index4InputDataBuffer = 0
                            End If
                        End If
                    Else
                        index4InputDataBuffer = 0
                    End If

                End If
            End If
        End SyncLock
        Return ln
    End Function

    <Description("This method reads a string up to the specified value. While the returned string does not include the value, the value is removed from the input buffer.")> _
    Function ReadTo(value As String) As String
        'this method reads a string up to the specified value. While the returned string does not include the value, the value is removed from the input buffer.
        If mISOpen = False Then Throw New InvalidOperationException
        ' In Visual Basic a Nothing string compares equal to "", so a Nothing value is rejected
        ' here with ArgumentException.
        If value = "" Then
            Dim InvalidValue As New ArgumentException
            Throw InvalidValue
        End If
        If value Is Nothing Then
            Dim nullValue As New ArgumentNullException
            Throw nullValue
        End If
        Dim errRead As New TimeoutException
        Dim startpos As Integer
        Dim ln As String = ""
        Dim i As Integer
        If Me.ReadTimeout = InfiniteTimeout Then
            Do
            Loop Until index4InputDataBuffer <> 0
        Else
            Dim starttime As Long = Now.Ticks
            Do Until index4InputDataBuffer <> 0 OrElse (Now.Ticks - starttime) / TimeSpan.TicksPerMillisecond >= ReadTimeout
            Loop
            If index4InputDataBuffer = 0 Then Throw errRead
        End If
        SyncLock RxdBlock
            If index4InputDataBuffer > 0 Then
                ln = System.Text.Encoding.UTF8.GetString(InputDataBuffer, 0, index4InputDataBuffer)
                ' InStr is 1-based, and the delimiter itself is removed along with the text before
                ' it. Example: "12;34" with ";" gives startpos 3 and returns "12", leaving "34" (5
                ' - (2 + 1) = 2).
                startpos = InStr(ln, value)
                ' If value is not found, "" is returned at once and the buffer is kept.
                If startpos = 0 Then
                    ' return nothing
                    ln = ""
                Else
                    ln = ln.Substring(0, startpos - 1)
                    ' From here startpos - 1 + value.Length is the byte count of ln and value, which
                    ' differs from their length once they hold a character of more than one byte.
                    startpos = System.Text.Encoding.UTF8.GetByteCount(ln & value) - value.Length + 1
                    ' Size of RxdBuffer must be at least the string length searching for
                    If index4InputDataBuffer > startpos - 1 + value.Length Then
                        For i = startpos - 1 + value.Length To index4InputDataBuffer - 1
                            InputDataBuffer(i - startpos + 1 - value.Length) = InputDataBuffer(i)
                        Next
                        index4InputDataBuffer = index4InputDataBuffer - (startpos - 1 + value.Length)
                    Else
                        index4InputDataBuffer = 0
                    End If
                End If
            Else
                Throw errRead
            End If
        End SyncLock
        Return ln
    End Function

    <Description("Write a specified number of bytes to the virtual serial port using data from a buffer")> _
    Overloads Sub Write(buffer As Byte(), offset As Integer, count As Integer)
        'Write (buffer() As Byte, offset As Integer, count As Integer ) 
        'full namespace is Write (buffer() As System.Byte, offset As System.Int32, count As System.Int32 ) ' Does not return a value 

        'Writes a specified number of bytes to the virtual serial port using data from a buffer.
        If mISOpen = False Then Throw New InvalidOperationException
        Dim errWrite As New TimeoutException
        Dim starttime As Long
        ' With no time limit, more than WriteBufferSize goes in parts of WriteBufferSize, since the
        ' wait for free space to cover count would never end.
        If WriteTimeout = SerialPort.InfiniteTimeout AndAlso count > WriteBufferSize Then
            For j As Integer = offset To offset + count - 1 Step WriteBufferSize
                Me.Write(buffer, j, Math.Min(WriteBufferSize, offset + count - j))
            Next
            Exit Sub
        End If
        ' The C side waits until free space covers count, then appends. Example: WriteBufferSize
        ' 2048 with 2000 buffered and count 100 waits until at most 1948 are buffered.
        If mSide = "C" Then
            If WriteTimeout = System.IO.Ports.SerialPort.InfiniteTimeout Then
                Do
                Loop Until (WriteBufferSize - index4OutputDataBuffer >= count)
                SyncLock TxdBlock
                    ' Copy and index update happen under TxdBlock, so they change together.
                    System.Buffer.BlockCopy(buffer, offset, OutputDataBuffer, index4OutputDataBuffer, count)
                    index4OutputDataBuffer = index4OutputDataBuffer + count
                End SyncLock
            Else
                starttime = Now.Ticks
                Do Until (WriteBufferSize - index4OutputDataBuffer >= count) OrElse (Now.Ticks - starttime) / TimeSpan.TicksPerMillisecond >= WriteTimeout
                Loop
                If WriteBufferSize - index4OutputDataBuffer < count Then Throw errWrite
                SyncLock TxdBlock
                    System.Buffer.BlockCopy(buffer, offset, OutputDataBuffer, index4OutputDataBuffer, count)
                    index4OutputDataBuffer = index4OutputDataBuffer + count
                End SyncLock
            End If
        Else
            ' With no client connected, the S side fails at once with TimeoutException, whatever
            ' WriteTimeout is.
            If qtyServerThreadConnected <= 0 Then Throw errWrite
            ' Output is added only while no writer thread has sent the current output: a thread that
            ' has sent it would miss what is added.
Wait4S:
            If WriteTimeout = SerialPort.InfiniteTimeout Then
                ' On the S side this wait for CountTransmitting4S to reach zero has no time limit,
                ' even when WriteTimeout is finite.
                Do Until CountTransmitting4S <= 0
                Loop
                Do Until WriteBufferSize - index4OutputDataBuffer >= count
                Loop
                SyncLock TxdBlock
                    If CountTransmitting4S > 0 Then GoTo Wait4S
                    System.Buffer.BlockCopy(buffer, offset, OutputDataBuffer, index4OutputDataBuffer, count)
                    index4OutputDataBuffer = index4OutputDataBuffer + count
                End SyncLock
            Else
                Do Until CountTransmitting4S <= 0
                Loop
                starttime = Now.Ticks
                Do Until (WriteBufferSize - index4OutputDataBuffer >= count) OrElse (Now.Ticks - starttime) / TimeSpan.TicksPerMillisecond >= WriteTimeout
                Loop
                If WriteBufferSize - index4OutputDataBuffer < count Then Throw errWrite
                SyncLock TxdBlock
                    If CountTransmitting4S > 0 Then GoTo Wait4S
                    System.Buffer.BlockCopy(buffer, offset, OutputDataBuffer, index4OutputDataBuffer, count)
                    index4OutputDataBuffer = index4OutputDataBuffer + count
                End SyncLock
            End If
        End If
    End Sub

    <Description("Write a specified number of characters to the virtual serial port using data from a buffer")> _
    Overloads Sub Write(buffer As Char(), offset As Integer, count As Integer)
        'Write (buffer() As Char, offset As Integer, count As Integer ) 
        'full namespace is Write (buffer() As System.Char, offset As System.Int32, count As System.Int32 ) ' Does not return a value 

        'Writes a specified number of bytes to the virtual serial port using data from a buffer.
        'Convert the char array to a byte array by UTF8 conversion, then  call write method
        If mISOpen = False Then Throw New InvalidOperationException
        Dim bytes() As Byte
        Try
            ' One character may become several bytes: "é" becomes 2. The byte count is what goes
            ' to Write.
            bytes = System.Text.Encoding.UTF8.GetBytes(buffer, offset, count)
        Catch e As Exception
            Throw e
        End Try
        Me.Write(bytes, 0, bytes.Length)
    End Sub

    <Description("Write the specified string to the virtual serial port")> _
    Overloads Sub Write(text As String)
        'Write (text As String) ' Does not return a value 
        'full namespace is Write (text As System.String) ' Does not return a value

        'Write the specified string to the virtual serial port.
        'Convert the specified string to a byte array by UTF8 conversion, then  call write method
        If mISOpen = False Then Throw New InvalidOperationException
        Dim bytes() As Byte
        Try
            bytes = System.Text.Encoding.UTF8.GetBytes(text)
        Catch e As Exception
            Throw e
        End Try
        Me.Write(bytes, 0, bytes.Length)
    End Sub

    <Description("Write the specified string and the IO.SerialPort.NewLine to the virtual serial port")> _
    Overloads Sub WriteLine(text As String)
        'Write the specified string and the IO.SerialPort.NewLine to the virtual serial port
        'Convert the specified string to a byte array by UTF8 conversion (with NewLine value), then call write method
        If mISOpen = False Then Throw New InvalidOperationException
        Dim bytes() As Byte
        Try
            ' CR LF is always appended, whatever the NewLine property holds. This is the
            ' terminator ReadLine on the peer looks for.
            bytes = System.Text.Encoding.UTF8.GetBytes(text & ControlChars.Cr & ControlChars.Lf)
        Catch e As Exception
            Throw e
        End Try
        Me.Write(bytes, 0, bytes.Length)
    End Sub

    ''' <summary>
    ''' Serves one client connection, then loops back to Create1 to offer a fresh pair of pipe
    ''' instances. It never returns.
    ''' </summary>
    Private Sub ServerThread()
        Dim pipeTxd, pipeRxd As NamedPipeServerStream
        'Create new security for the pipe that will allow it to be connected to by a process running as a non-privileged administrator.
        Dim pipeSecurity As PipeSecurity = New System.IO.Pipes.PipeSecurity()
        ' Built-in Users may read and write the pipe, but not create instances of it that clients could reach.
        Dim user As SecurityIdentifier = New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
        Dim pipeRightsUsers As PipeAccessRights = PipeAccessRights.ReadWrite Or PipeAccessRights.ReadPermissions
        Dim ByteReadStream4Server As ByteReadStream
        Dim ByteWriteStream4Server As ByteWriteStream
        Dim readThread As Threading.Thread
        Dim writeThread As Threading.Thread
        Dim DataRcvdEventArgs As SerialDataReceivedEventArgs
        Dim constructorInfoObj As System.Reflection.ConstructorInfo

        pipeSecurity.AddAccessRule(New PipeAccessRule(user, pipeRightsUsers, AccessControlType.Allow))

        'The running user creates the further instances for the other server threads. Mono on Unix has no user SID and no PipeSecurity.
        If Environment.OSVersion.Platform <> PlatformID.Unix Then user = WindowsIdentity.GetCurrent().User
        ' The running user and Local System get full control.
        pipeSecurity.AddAccessRule(New PipeAccessRule(user, PipeAccessRights.FullControl, AccessControlType.Allow))
        user = New SecurityIdentifier(WellKnownSidType.LocalSystemSid, Nothing)
        pipeSecurity.AddAccessRule(New PipeAccessRule(user, PipeAccessRights.FullControl, AccessControlType.Allow))
        ' Mono on Unix refuses any PipeSecurity: pipes there carry no access rules.
        If Environment.OSVersion.Platform = PlatformID.Unix Then pipeSecurity = Nothing

Create1:
        'Create new named pipe instances. User must have WRITE access to the named pipe object in order to open the pipe, be not truncate to 8 bytes
        pipeTxd = New NamedPipeServerStream(mPortName & "TXD", PipeDirection.Out, numThreads, PipeTransmissionMode.Byte, PipeOptions.None, 0, 0, pipeSecurity)
        pipeRxd = New NamedPipeServerStream(mPortName & "RXD", PipeDirection.In, numThreads, PipeTransmissionMode.Byte, PipeOptions.None, 0, 0, pipeSecurity)
        ' Both pipe instances already exist before either wait. The client can therefore connect
        ' RXD before TXD, as ClientThread does, without stalling against this order.
        pipeTxd.WaitForConnection() 'Wait for Client connecting the pipe.
        pipeRxd.WaitForConnection() 'Wait for Client connecting the pipe.
        ' Counts connected pairs across all server threads, hence Interlocked.
        Interlocked.Increment(qtyServerThreadConnected)

        ' New a thread to read data from the Rxd pipe
        ByteReadStream4Server = New ByteReadStream(pipeRxd)
        readThread = New Thread(AddressOf ByteReadStream4Server.startRead)
        ' New a thread to write data to the Txd pipe
        ByteWriteStream4Server = New ByteWriteStream(pipeTxd, True)
        writeThread = New Thread(AddressOf ByteWriteStream4Server.startWrite)
        writeThread.IsBackground = True
        readThread.IsBackground = True
        writeThread.Start()
        readThread.Start()

        ' SerialDataReceivedEventArgs has no public constructor, so the non-public one taking a
        ' SerialData is fetched by reflection. Every event raised here reports SerialData.Eof.
        constructorInfoObj = (GetType(SerialDataReceivedEventArgs)).GetConstructor(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic, Nothing, _
            New Type() {GetType(SerialData)}, Nothing)
        'create a new instance of the SerialDataReceivedEventArgs
        DataRcvdEventArgs = constructorInfoObj.Invoke(New Object() {SerialData.Eof})

        Dim connected As Boolean

        Do
            ' A 1 ms pause paces the polling, which sets the minimum delay for events and
            ' disconnect detection.
            Thread.Sleep(1)
            If mISOpen = False Then
                ByteReadStream4Server.Cancel = True
                ByteWriteStream4Server.Cancel = True
            Else
                ByteReadStream4Server.Cancel = False
                ByteWriteStream4Server.Cancel = False
            End If
            ' raise event if any data has been received from the virtual serial port peer
            If ByteReadStream4Server.RaiseDataReceived Then DataRcvdEventArgs = constructorInfoObj.Invoke(New Object() {SerialData.Eof}) : ByteReadStream4Server.RaiseDataReceived = False : RaiseEvent DataReceived(Me, DataRcvdEventArgs)

            ' Losing either pipe, or the reader reaching the end of its stream, ends this session.
            connected = pipeTxd.IsConnected AndAlso pipeRxd.IsConnected AndAlso readThread.IsAlive  'false if they are disconnected by client.
            If Not connected Then
                Interlocked.Decrement(qtyServerThreadConnected)
                Try
                    ' Exceptions from aborting the workers are ignored.
                    readThread.Abort()
                Catch ex As Exception
                End Try
                Try
                    writeThread.Abort()
                Catch ex As Exception
                End Try
                Exit Do
            End If
        Loop
        ByteReadStream4Server.Cancel = True
        ByteWriteStream4Server.Cancel = True
        ' Gives the workers 10 ms after Cancel before their references are dropped.
        Thread.Sleep(10)
        ByteReadStream4Server = Nothing
        ByteWriteStream4Server = Nothing
        ' The port is reported closed and its buffers emptied only when the last client pair is
        ' gone. Other connections keep sharing the same buffers.
        If qtyServerThreadConnected = 0 Then
            mISOpen = False
            index4InputDataBuffer = 0
            index4OutputDataBuffer = 0
            ' As in Close: a count left by clients that went mid-output would hold Write for ever.
            CountTransmitting4S = 0
        End If
        pipeTxd.Disconnect()
        pipeRxd.Disconnect()
        pipeTxd.Close()
        pipeRxd.Close()
        pipeTxd.Dispose()
        pipeRxd.Dispose()
        GoTo Create1
    End Sub

    Private Sub ClientThread()
        Dim pipeClientTxd, pipeClientRxd As NamedPipeClientStream    'NamedPipeClientStream means to open an existing pipe
        Dim ByteReadStream4Client As ByteReadStream
        Dim ByteWriteStream4Client As ByteWriteStream
        Dim readThread As Threading.Thread
        Dim writeThread As Threading.Thread
        Dim DataRcvdEventArgs As SerialDataReceivedEventArgs
        Dim constructorInfoObj As System.Reflection.ConstructorInfo
        Dim connected As Boolean = False

        ' With the IP option, Dns.GetHostEntry turns the address into the host name used as pipe
        ' server. A host that cannot be found or reached fails as a Connect does below.
        Try
            If mServerUseIPAddress = False Then
                If Trim(mServerHostName) = "" Then
                    ' The client writes into RXD and reads from TXD, mirroring the server.
                    pipeClientRxd = New NamedPipeClientStream(".", mPortName & "RXD", PipeDirection.Out, PipeOptions.None, TokenImpersonationLevel.Impersonation)
                    pipeClientTxd = New NamedPipeClientStream(".", mPortName & "TXD", PipeDirection.In, PipeOptions.None, TokenImpersonationLevel.Impersonation)
                Else
                    pipeClientRxd = New NamedPipeClientStream(Trim(mServerHostName), mPortName & "RXD", PipeDirection.Out, PipeOptions.None, TokenImpersonationLevel.Impersonation)
                    pipeClientTxd = New NamedPipeClientStream(Trim(mServerHostName), mPortName & "TXD", PipeDirection.In, PipeOptions.None, TokenImpersonationLevel.Impersonation)
                End If
            Else
                'determine if the server that corresponds to the specified hostname
                Dim hostname As String = Dns.GetHostEntry(mServerIPAddress).HostName
                pipeClientRxd = New NamedPipeClientStream(hostname, mPortName & "RXD", PipeDirection.Out, PipeOptions.None, TokenImpersonationLevel.Impersonation)
                pipeClientTxd = New NamedPipeClientStream(hostname, mPortName & "TXD", PipeDirection.In, PipeOptions.None, TokenImpersonationLevel.Impersonation)
            End If
            ' Each Connect waits up to 3000 ms. On failure both pipes are closed, the port is
            ' marked closed, a message box is shown from this background thread, and the thread
            ' ends.
            pipeClientRxd.Connect(3000)
            pipeClientTxd.Connect(3000)
        Catch ex As Exception
            pipeClientRxd?.Close()
            pipeClientTxd?.Close()
            pipeClientRxd = Nothing
            pipeClientTxd = Nothing
            mISOpen = False
            MsgBox(ex.Message)
            Exit Sub
        End Try

        ByteReadStream4Client = New ByteReadStream(pipeClientTxd)
        readThread = New Thread(AddressOf ByteReadStream4Client.startRead)
        ByteWriteStream4Client = New ByteWriteStream(pipeClientRxd, False)
        writeThread = New Thread(AddressOf ByteWriteStream4Client.startWrite)
        readThread.IsBackground = True
        writeThread.IsBackground = True
        readThread.Start()
        writeThread.Start()

        constructorInfoObj = (GetType(SerialDataReceivedEventArgs)).GetConstructor(System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic, Nothing, _
            New Type() {GetType(SerialData)}, Nothing)
        'create a new instance of the SerialDataReceivedEventArgs
        DataRcvdEventArgs = constructorInfoObj.Invoke(New Object() {SerialData.Eof})

        Do
            Thread.Sleep(1)
            If mISOpen = False Then
                ByteReadStream4Client.Cancel = True
                ByteWriteStream4Client.Cancel = True
            Else
                ByteReadStream4Client.Cancel = False
                ByteWriteStream4Client.Cancel = False
            End If
            If ByteReadStream4Client.RaiseDataReceived Then DataRcvdEventArgs = constructorInfoObj.Invoke(New Object() {SerialData.Eof}) : ByteReadStream4Client.RaiseDataReceived = False : RaiseEvent DataReceived(Me, DataRcvdEventArgs)

            connected = pipeClientTxd.IsConnected AndAlso pipeClientRxd.IsConnected AndAlso readThread.IsAlive  'false if they are disconnected by server.
            If Not connected Then
                Try
                    readThread.Abort()
                Catch ex As Exception
                End Try
                Try
                    writeThread.Abort()
                Catch ex As Exception
                End Try
                Exit Do
            End If
        Loop

        ByteReadStream4Client.Cancel = True
        ByteWriteStream4Client.Cancel = True
        Thread.Sleep(10)
        ByteReadStream4Client = Nothing
        ByteWriteStream4Client = Nothing

        pipeClientRxd.Close()
        pipeClientTxd.Close()
        pipeClientRxd = Nothing
        pipeClientTxd = Nothing
        ' Unlike the server, the client marks the port closed on any disconnect and ends its
        ' thread. Using it again needs Open.
        mISOpen = False
        index4InputDataBuffer = 0
        index4OutputDataBuffer = 0

    End Sub

End Class
