''' <summary>
''' State shared by VRSerialPort and its reader and writer threads. It is per process (per
''' AppDomain), so one process holds one side of one port.
''' </summary>
Friend Module SharedState
    ' Sized by Open from ReadBufferSize and WriteBufferSize.
    Friend InputDataBuffer() As Byte
    Friend OutputDataBuffer() As Byte
    ' Counts of the bytes held in each buffer.
    Friend index4InputDataBuffer As Integer
    Friend index4OutputDataBuffer As Integer
    ' Taken by SyncLock for the input and the output buffer.
    Friend RxdBlock As New Object
    Friend TxdBlock As New Object
    ' Behind ReceivedBytesThreshold; SerialPort's default is 1.
    Friend mReceivedBytesThreshold As Integer = 1
    ' How many S side writer threads have sent the current output.
    Friend CountTransmitting4S As Integer
    ' Counts the outputs that every S side writer thread has sent, so each thread knows a new one.
    Friend RoundTransmitting4S As Integer
    ' Connected client pairs, changed through Interlocked.
    Friend qtyServerThreadConnected As Integer
End Module
