' Keeps one TCP connection to a telnet server and exchanges plain text over it. Read drains the
' socket through ParseTelnet, which answers option negotiation in place and keeps data bytes;
' textcleanup then strips colour codes and escape characters. WriteLine and each read pass sleep
' TimeOutMs, so that field sets the pace of every exchange. A session is expected to go New,
' Login, commands, then logout, which closes the socket and drops it.
Namespace MinimalisticTelnet
    Public Class TelnetConnection

        Dim tcpSocket As System.Net.Sockets.TcpClient
        Private errorreadingtelnet As Boolean = False
        ''' <summary>
        ''' Milliseconds slept after every WriteLine and after every read pass in Read.
        ''' </summary>
        Private TimeOutMs As Integer = 350

        Private Function textcleanup(ByVal str As String) As String

            ' Must run before the colour, "[0m" and bare ESC removals, because this sequence
            ' contains all three.
            str = Replace(str, Chr(27) + "[0;34m--> " + Chr(27) + "[0m", "")
            str = Replace(str, "[0;31m", "")
            str = Replace(str, "[1;31m", "")
            str = Replace(str, "[0;32m", "")
            str = Replace(str, "[1;32m", "")
            str = Replace(str, "[0;34m", "")
            str = Replace(str, "[1;34m", "")
            str = Replace(str, "[0;35m", "")
            str = Replace(str, "[1;35m", "")
            str = Replace(str, "[0;36m", "")
            str = Replace(str, "[1;36m", "")
            str = Replace(str, "[0;37m", "")
            str = Replace(str, "[1;37m", "")
            str = Replace(str, "[1;37m", "")
            str = Replace(str, "[0m", "")
            str = Replace(str, "[0;0m", "")

            ' Each space followed by a backspace is dropped as a pair.
            str = Replace(str, " " + Chr(8), "")
            ' Bare ESC characters left by codes not listed above go last, leaving their bracket
            ' text in place.
            str = Replace(str, Chr(27), "")
            textcleanup = str

        End Function

        Public Sub New(ByVal Hostname As String, ByVal Port As Integer)
            Try
                ' If this fails, tcpSocket stays Nothing, the message is shown and logged, and the
                ' main form is told to close.
                tcpSocket = New System.Net.Sockets.TcpClient(Hostname, Port)
            Catch excpt As Exception
                MsgBox(excpt.Message & vbCrLf & "Tuner nie odpowiada na zapytanie TELNET" & vbCrLf & "Aplikacja zostanie zamknięta...")
                write_log(excpt.Message & vbCrLf & "Tuner nie odpowiada na zapytanie TELNET" & vbCrLf & "Aplikacja zostanie zamknięta...")
                SCmini.Close()
            End Try
        End Sub
        Public Function logout()
            ' WriteLine already sleeps TimeOutMs after sending; the second sleep here gives the
            ' server more time before the socket is closed.
            WriteLine("exit")

            System.Threading.Thread.Sleep(TimeOutMs)
            tcpSocket.Close()
            tcpSocket = Nothing
        End Function
        Public Function Login(ByVal Username As String, _
            ByVal Password As String, ByVal LoginTimeOutMs As Integer) As String

            ' The login exchange uses the caller's timeout, and the old value is put back before
            ' every return.
            Dim oldtimeout = TimeOutMs
            TimeOutMs = LoginTimeOutMs


            ' A reply ending in # is taken as a shell already open, so no user name is sent; one
            ' ending in a colon is taken as the login prompt.
            Dim s As String = Read()
            ' An empty reply also compares equal to Nothing in Visual Basic, so it is handled as
            ' no answer.
            If s = Nothing Then
                Me.errorreadingtelnet = True
                TimeOutMs = oldtimeout
                Return "Błąd łączenia poprzez telnet: brak odpowiedzi"
            ElseIf Not s.TrimEnd().EndsWith("#") Then
                If Not s.TrimEnd().EndsWith(":") = True Then
                    TimeOutMs = oldtimeout
                    Return "Błąd łączenia poprzez telnet: no login prompt"
                Else
                    WriteLine(Username)
                End If
            End If

            ' Each new read is appended to s, so the returned text holds the whole login exchange,
            ' banner included.
            System.Threading.Thread.Sleep(LoginTimeOutMs)
            s += Read()

            ' When the shell prompt came first, s still ends in # here and the password step is
            ' skipped too.
            If Not s.TrimEnd().EndsWith("#") Then
                If Not s.TrimEnd().EndsWith(":") = True Then
                    TimeOutMs = oldtimeout
                    Return s & vbCrLf & "Błąd łączenia poprzez telnet: no password prompt"
                Else
                    WriteLine(Password)
                End If
            End If

            s += Read()

            TimeOutMs = oldtimeout

            Return s

        End Function
        Public Function WriteLine(ByVal cmd As String) As Boolean
            Dim ret As Boolean = True
            ret = Write(cmd + vbLf)

            System.Threading.Thread.Sleep(TimeOutMs)

            Return ret
        End Function
        Public Function Write(ByVal cmd As String) As Boolean
            Dim ret As Boolean = True
            Try
                ' A dropped connection returns False quietly; any exception, including one from a
                ' socket never made, is logged, shown and turned into False.
                If Not tcpSocket.Connected Then Return False
                ' ASCII encoding replaces each character above 127 with a question mark.
                Dim buf() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(cmd.Replace(vbNullChar & "xFF", _
                    vbNullChar & "xFF" & vbNullChar & "xFF"))
                tcpSocket.GetStream().Write(buf, 0, buf.Length)

            Catch excp As Exception
                write_log("Błąd wysłania komendy poprzez Telnet: " + excp.Message)
                MsgBox(excp.Message + vbCrLf + vbCrLf + "Rozpocznij całą procedurę jeszcze raz!", MsgBoxStyle.Critical, "Błąd wysyłania komendy przez Telnet!")
                ret = False

            End Try
            Return ret
        End Function

        Public Function Read() As String

            Dim sb As New System.Text.StringBuilder

            Try
                ' Error texts come back as the result in the same way as data, so callers cannot
                ' tell them apart by type.
                If Not tcpSocket.Connected Then _
                    Return "Błąd odczytu poprzez telnet"
                ' Keeps draining while new bytes arrive within each TimeOutMs pause; output that
                ' comes later is left for the next Read.
                Do

                    ParseTelnet(sb)
                    System.Threading.Thread.Sleep(TimeOutMs)

                Loop While tcpSocket.Available > 0

            Catch excp As Exception
                Return excp.Message
            End Try

            Return textcleanup(sb.ToString())
        End Function
        Public ReadOnly Property IsConnected() As Boolean
            Get
                Return tcpSocket.Connected
            End Get
        End Property

        ''' <summary>
        ''' IAC starts a telnet command. For DO, DONT, WILL and WONT the option byte is read and
        ''' answered.
        ''' </summary>
        Private Sub ParseTelnet(ByVal sb As System.Text.StringBuilder)
            While tcpSocket.Available > 0
                Dim input As Integer = tcpSocket.GetStream().ReadByte()
                Select Case input
                    Case -1
                    Case Verbs.IAC
                        Dim inputverb As Integer = tcpSocket.GetStream().ReadByte()

                        If inputverb = -1 Then Exit Select
                        Select Case inputverb
                            ' A doubled IAC stands for one data byte of value 255.
                            Case Verbs.IAC
                                sb.Append(Chr(inputverb))
                            Case Verbs.DO, Verbs.DONT, Verbs.WILL, Verbs.WONT

                                Dim inputoption As Integer = tcpSocket.GetStream().ReadByte()
                                If inputoption = -1 Then Exit Select
                                ' The reply is three bytes: IAC, the chosen verb and the same
                                ' option.
                                tcpSocket.GetStream().WriteByte(Verbs.IAC)
                                ' SGA is accepted: DO is answered with WILL, the others with DO.
                                ' Every other option is refused with WONT for DO and DONT
                                ' otherwise.
                                If inputoption = Options.SGA Then
                                    tcpSocket.GetStream().WriteByte(If(inputverb = Verbs.DO, _
                                        Verbs.WILL, Verbs.DO))
                                Else
                                    tcpSocket.GetStream().WriteByte(If(inputverb = Verbs.DO, _
                                        Verbs.WONT, Verbs.DONT))
                                End If
                                tcpSocket.GetStream().WriteByte(inputoption)
                            ' Any other command byte after IAC is dropped alone, so the bytes that
                            ' follow it, such as a subnegotiation's, are read as text.
                            Case Else
                        End Select
                    Case Else
                        sb.Append(Chr(input))
                End Select
            End While
        End Sub

    End Class
End Namespace
