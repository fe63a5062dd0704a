Imports System.IO
Imports System.IO.Pipes

Friend Class ByteWriteStream
    Private iostream As Stream
    Public Cancel As Boolean
    ''' <summary>
    ''' True selects the server stream and the round counting; False selects the client stream,
    ''' which writes the buffer once and clears it.
    ''' </summary>
    Private Server As Boolean
    ''' <summary>
    ''' Sent and SentRound record whether this writer has already sent the current round, so each
    ''' writer sends a round's data once.
    ''' </summary>
    Private Sent As Boolean
    Private SentRound As Integer
    Public Sub New(ios As Stream, Server As Boolean)
        iostream = ios
        Me.Server = Server
        Cancel = False
        Sent = False
    End Sub
    Public Sub startWrite()
        Dim pipeClient As NamedPipeClientStream
        If TypeOf (iostream) Is NamedPipeClientStream Then
            pipeClient = CType(iostream, NamedPipeClientStream)
        End If
        Dim pipeServer As NamedPipeServerStream
        If TypeOf (iostream) Is NamedPipeServerStream Then
            pipeServer = CType(iostream, NamedPipeServerStream)
        End If
        While True
            If Not Server Then
                ' The index is checked once before taking the lock and again inside it. The lock
                ' is only taken when there is data, and the data is still there once the lock is
                ' held.
                If index4OutputDataBuffer <> 0 Then
                    SyncLock (TxdBlock)
                        If index4OutputDataBuffer <> 0 Then
                            If Not Cancel Then
                                If pipeClient.IsConnected Then
                                    iostream.Write(OutputDataBuffer, 0, index4OutputDataBuffer)
                                    iostream.Flush()
                                End If
                            End If
                            ' The buffer is emptied even when nothing was written because of
                            ' Cancel or a lost connection, so those bytes are dropped.
                            index4OutputDataBuffer = 0
                        End If
                    End SyncLock
                End If
            Else
                If index4OutputDataBuffer <> 0 Then
                    SyncLock (TxdBlock)
                        If index4OutputDataBuffer <> 0 Then
                            ' Comparing SentRound lets a writer send again when another writer has
                            ' closed the round while this writer's Sent was still True.
                            If Not Sent OrElse SentRound <> RoundTransmitting4S Then
                                If Not Cancel Then
                                    If pipeServer.IsConnected Then
                                        iostream.Write(OutputDataBuffer, 0, index4OutputDataBuffer)
                                        iostream.Flush()
                                    End If
                                End If
                                Sent = True
                                SentRound = RoundTransmitting4S
                                CountTransmitting4S += 1
                            End If
                            ' Each server writer adds one per round. For example, with 3
                            ' connected, the third send brings the count to 3, which clears the
                            ' buffer and starts the next round.
                            If CountTransmitting4S >= qtyServerThreadConnected Then
                                CountTransmitting4S = 0
                                index4OutputDataBuffer = 0
                                Sent = False
                                RoundTransmitting4S += 1
                            End If
                        End If
                    End SyncLock
                Else
                    ' An empty buffer also clears Sent, ready for the next data.
                    Sent = False
                End If
            End If
        End While
    End Sub

End Class
