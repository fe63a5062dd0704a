Imports System.IO
Imports System.IO.Pipes

Friend Class ByteReadStream
    Private iostream As Stream
    Public Cancel As Boolean
    Public RaiseDataReceived As Boolean
    Public Sub New(ios As Stream)
        iostream = ios
        RaiseDataReceived = False
        Cancel = False
    End Sub
    ''' <summary>
    ''' Blocks while reading until the peer closes or disconnects; if the stream is neither a pipe
    ''' client nor a pipe server, the method returns at once.
    ''' </summary>
    Public Sub startRead()
        Dim CountRead As Integer
        ' Each read takes at most 2048 bytes (indices 0 to 2047).
        Dim BufferRead(2047) As Byte
        Dim pipeClient As NamedPipeClientStream
        If TypeOf (iostream) Is NamedPipeClientStream Then
            pipeClient = CType(iostream, NamedPipeClientStream)
        End If
        Dim pipeServer As NamedPipeServerStream
        If TypeOf (iostream) Is NamedPipeServerStream Then
            pipeServer = CType(iostream, NamedPipeServerStream)
        End If
        If Not pipeClient Is Nothing Then
            While True
                If pipeClient.IsConnected Then
                    ' A failed read, such as on a broken pipe, ends the method quietly instead of
                    ' throwing.
                    Try
                        CountRead = iostream.Read(BufferRead, 0, BufferRead.Length)
                    Catch ex As Exception
                        Return
                    End Try
                    ' A read of 0 bytes is the end of the stream: the peer has gone.
                    If CountRead = 0 Then Return
                Else
                    ' So is a pipe no longer connected; going on would add the last read again.
                    Return
                End If
                If CountRead > 0 Then
                    ' When Cancel is True the read still happens, but its bytes are dropped
                    ' instead of being added to InputDataBuffer.
                    If Not Cancel Then
                        ' Waits until the reads have made room in the input buffer.
                        Do Until InputDataBuffer.Length - index4InputDataBuffer >= CountRead
                        Loop
                        ' The copy, the index update and the threshold check happen under
                        ' RxdBlock. Other threads taking the same lock therefore never see the
                        ' bytes copied without the index moved.
                        SyncLock (RxdBlock)
                            Buffer.BlockCopy(BufferRead, 0, InputDataBuffer, index4InputDataBuffer, CountRead)
                            index4InputDataBuffer += CountRead
                            ' For example, with 4 bytes already buffered, a read of 8 bytes and a
                            ' threshold of 10, the index becomes 12 and the flag is set. Nothing
                            ' in this class sets RaiseDataReceived back to False.
                            If index4InputDataBuffer >= mReceivedBytesThreshold Then
                                RaiseDataReceived = True
                            End If
                        End SyncLock
                    End If
                End If
            End While
        End If
        If Not pipeServer Is Nothing Then
            While True
                If pipeServer.IsConnected Then
                    ' Unlike the client branch, an exception from this read is not caught, so it
                    ' leaves the method.
                    CountRead = iostream.Read(BufferRead, 0, BufferRead.Length)
                    If CountRead = 0 Then Return
                Else
                    Return
                End If
                If CountRead > 0 Then
                    If Not Cancel Then
                        ' Waits until the reads have made room in the input buffer.
                        Do Until InputDataBuffer.Length - index4InputDataBuffer >= CountRead
                        Loop
                        SyncLock (RxdBlock)
                            Buffer.BlockCopy(BufferRead, 0, InputDataBuffer, index4InputDataBuffer, CountRead)
                            index4InputDataBuffer += CountRead
                            ' Same threshold rule as the client branch.
                            If index4InputDataBuffer >= mReceivedBytesThreshold Then
                                RaiseDataReceived = True
                            End If
                        End SyncLock
                    End If
                End If
            End While
        End If
    End Sub
End Class
