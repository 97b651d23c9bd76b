' Stand-in receiver: its telnet service. Anyone logs in; every line received is echoed back as a
' terminal does, answered by the shell, and followed by a fresh prompt.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Telnet

    Sub Start()
        Dim listener As New TcpListener(IPAddress.Parse(Address), 23)
        listener.Start()
        Dim accepting As New Thread(Sub()
                                        Do
                                            Dim client As TcpClient = listener.AcceptTcpClient()
                                            Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                                            session.Start()
                                        Loop
                                    End Sub) With {.IsBackground = True}
        accepting.Start()
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim send = Sub(text As String)
                           Dim bytes = Encoding.ASCII.GetBytes(text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf))
                           stream.Write(bytes, 0, bytes.Length)
                       End Sub
            Try
                send(vbLf & "Receiver stand-in " & Address & vbLf & "login: ")
                Dim name As String = ReadLine(stream)
                If name Is Nothing Then Return
                send(name & vbLf & "Password: ")
                If ReadLine(stream) Is Nothing Then Return
                Dim session As New Session()
                send(vbLf & session.Prompt())
                Do
                    Dim line As String = ReadLine(stream)
                    If line Is Nothing Then Return
                    send(line & vbLf)
                    If session.Fdisk Is Nothing AndAlso line.Trim() = "exit" Then Return
                    Dim output As String
                    SyncLock Busy
                        output = session.Run(line)
                    End SyncLock
                    Console.WriteLine("# " & line)
                    send(output & session.Prompt())
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A line up to LF, without CR and without telnet commands (IAC and its verb and option).
    ''' Nothing when the connection ends.
    ''' </summary>
    Private Function ReadLine(stream As NetworkStream) As String
        Dim line As New StringBuilder()
        Do
            Dim b As Integer = stream.ReadByte()
            Select Case b
                Case -1 : Return Nothing
                Case 10 : Return line.ToString()
                Case 13
                Case 255
                    Dim verb As Integer = stream.ReadByte()
                    ' Only the verb byte and, for verbs 251 to 254, one option byte are dropped,
                    ' unlike Telnet. There, IAC IAC stands for a data byte 255 and IAC SB begins a
                    ' subnegotiation that runs to IAC SE. Here the byte after IAC IAC is lost, and
                    ' a subnegotiation's option and data bytes land in the line.
                    If verb >= 251 AndAlso verb <= 254 Then stream.ReadByte()
                Case Else : line.Append(ChrW(b))
            End Select
        Loop
    End Function

End Module
