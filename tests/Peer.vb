Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A telnet peer for one connection on 127.0.0.3: sends its greeting, then answers each line it
''' receives; it keeps every byte the client sent.
''' </summary>
Public Class Peer
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the system pick a free port, which Port reads back once Start has bound it.
    ''' </summary>
    Private ReadOnly listener As New TcpListener(IPAddress.Parse("127.0.0.3"), 0)
    ''' <summary>
    ''' Every byte the client sent, in order, LFs included; the serving thread adds to it under
    ''' SyncLock on this list, so readers lock it too.
    ''' </summary>
    Public ReadOnly Received As New List(Of Byte)

    Public Sub New(greeting As String, answer As Func(Of String, String))
        listener.Start()
        Dim serving As New Thread(Sub()
                                      ' Only one connection is accepted; the loop runs until the
                                      ' client closes its side and ReadByte returns -1.
                                      Using client As TcpClient = listener.AcceptTcpClient(), stream As NetworkStream = client.GetStream()
                                          ' Code page 28591 maps each character 0 to 255 to one
                                          ' byte, so telnet command bytes written as characters in
                                          ' a greeting go out unchanged.
                                          Dim bytes As Byte() = Encoding.GetEncoding(28591).GetBytes(greeting)
                                          stream.Write(bytes, 0, bytes.Length)
                                          Dim line As New List(Of Byte)
                                          Dim b As Integer = stream.ReadByte()
                                          Do While b >= 0
                                              SyncLock Received
                                                  Received.Add(CByte(b))
                                              End SyncLock
                                              ' A line is the bytes before an LF, a CR kept; with
                                              ' no answer function nothing is sent back and the
                                              ' bytes only pile up in line.
                                              If b = 10 AndAlso answer IsNot Nothing Then
                                                  bytes = Encoding.ASCII.GetBytes(answer(Encoding.ASCII.GetString(line.ToArray())))
                                                  stream.Write(bytes, 0, bytes.Length)
                                                  line.Clear()
                                              Else
                                                  line.Add(CByte(b))
                                              End If
                                              b = stream.ReadByte()
                                          Loop
                                      End Using
                                  End Sub) With {.IsBackground = True}
        serving.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Stop()
    End Sub

End Class
