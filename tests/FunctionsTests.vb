Public Class FunctionsTests

    Private Const Address As String = "\b(?:\d{1,3}\.){3}\d{1,3}\b"

    <Fact>
    Public Sub Answer_asks_again_until_an_address_and_gives_127_0_0_1_for_an_empty_box()
        Using app As New App()
            app.Reply("Adres?", "tuner")
            app.Reply("Adres?", "10.1.2.3")
            app.Reply("Adres?", "")
            Dim given As String = Nothing
            Dim empty As String = Nothing
            app.Run(Sub()
                        given = functions.answer("Adres?", "Test", "", Address)
                        empty = functions.answer("Adres?", "Test", "", Address)
                    End Sub)
            Assert.Equal("10.1.2.3", given)
            Assert.Equal("127.0.0.1", empty)
            Assert.Equal(3, app.Seen.Count)
        End Using
    End Sub

    <Fact>
    Public Sub Komenda_telnet_cuts_the_echo_waits_for_the_prompt_and_collapses_doubled_prompts()
        ' The peer answers "ls" with its echo and one line, and any other line with doubled
        ' prompts; the expected text keeps "a" and only one prompt.
        Using peer As New Peer("/ # ", Function(line) If(line = "ls", "ls" & vbCrLf & "a" & vbCrLf, vbCrLf & "/ # " & vbCrLf & "/ # ")), app As New App()
            Dim answer As String = Nothing
            app.Run(Sub()
                        Dim client As New MinimalisticTelnet.TelnetConnection("127.0.0.3", peer.Port)
                        client.Read()
                        answer = functions.komenda_telnet("ls", client, 0, "")
                    End Sub)
            Assert.Equal(vbCrLf & "a" & vbCrLf & vbCrLf & "/ # ", answer)
        End Using
    End Sub

    <Fact>
    Public Sub Upload_with_progress_sends_all_of_a_file_under_5_KB()
        Dim small As String = Path.GetTempFileName()
        File.WriteAllText(small, New String("x"c, 250))
        Using receiver As New Receiver(False), app As New App()
            Dim sent As Boolean
            app.Run(Sub() sent = functions.upload_with_progress("ftp://127.0.0.2/%2ftmp/small.bin", small))
            Assert.True(sent)
            Assert.Equal(250, New FileInfo(Path.Combine(receiver.Root, "tmp", "small.bin")).Length)
        End Using
        File.Delete(small)
    End Sub

End Class
