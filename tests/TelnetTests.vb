Imports Softusb2_lite.MinimalisticTelnet

Public Class TelnetTests

    <Fact>
    Public Sub Read_accepts_suppress_go_ahead_refuses_other_options_and_drops_colour_codes()
        Dim esc As String = ChrW(27)
        ' Telnet commands from the peer, DO 3 and WILL 3, then DO 24 and WILL 1, followed by text
        ' wrapped in colour escape sequences.
        Dim greeting As String = String.Concat({255, 253, 3, 255, 251, 3, 255, 253, 24, 255, 251, 1}.Select(Function(b) ChrW(b))) &
            esc & "[0;34m--> " & esc & "[0m" & esc & "[1;32mready" & esc & "[0m / # "
        Using peer As New Peer(greeting, Nothing)
            Dim client As New TelnetConnection("127.0.0.3", peer.Port)
            Assert.Equal("ready / # ", client.Read())
            SyncLock peer.Received
                ' The client agrees to option 3 both ways, answers DO 24 with WONT and WILL 1 with
                ' DONT, and sends nothing else.
                Assert.Equal(New Byte() {255, 251, 3, 255, 253, 3, 255, 252, 24, 255, 254, 1}, peer.Received.ToArray())
            End SyncLock
        End Using
    End Sub

    <Fact>
    Public Sub Login_to_a_peer_that_says_nothing_reports_no_answer()
        Using peer As New Peer("", Nothing)
            ' An empty greeting gives the login nothing to read within its limit of 100, so it
            ' returns this message.
            Assert.Equal("Błąd łączenia poprzez telnet: brak odpowiedzi", New TelnetConnection("127.0.0.3", peer.Port).Login("root", "kathrein", 100))
        End Using
    End Sub

    <Fact>
    Public Sub A_receiver_that_does_not_answer_telnet_is_reported_and_the_program_closes()
        Using app As New App()
            app.Run(Sub()
                        ' Port 1 has no listener in these tests, so the connection fails; the
                        ' asserts show that the failure is reported and the program ends.
                        Dim refused As New TelnetConnection("127.0.0.3", 1)
                    End Sub)
            Assert.Contains(app.Seen, Function(t) t.Contains("Tuner nie odpowiada na zapytanie TELNET"))
            Assert.True(app.Ended())
        End Using
    End Sub

End Class
