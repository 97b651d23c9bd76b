' Shared helpers that drive a receiver over FTP and telnet and keep a log. komenda_telnet sends
' one shell command on an open TelnetConnection and reads until a prompt shows or its counter runs
' out. komendy_telnet opens its own session for a list of commands, and utworz_partycje scripts
' fdisk through a connection it is given. Transfers go through WebClient with one retry, or
' through FtpWebRequest in hundredths to show progress. Steps are logged through write_log, which
' translates the text, adds it to SCmini.akcje_log and appends it to akcje.log beside the program.
Imports System.Text.RegularExpressions
Public Module functions

    Public Function image_2_upload() As String
        SCmini.OpenFileDialog1.Filter = "All tar.gz files|*.tar.gz|All files|*.*"
        SCmini.OpenFileDialog1.FileName = ""
        SCmini.OpenFileDialog1.Title = translate("Wybierz dystrybucję E2 do instalacji:")

        If SCmini.OpenFileDialog1.ShowDialog() <> DialogResult.OK Then
            MsgBox(translate("Nie wybrano pliku, kończę pracę..."))
            ' Return False in a String function gives the text "False", which callers get instead
            ' of a path on cancel.
            Return False
        End If

        Return SCmini.OpenFileDialog1.FileName
    End Function

    ''' <summary>
    ''' Sends scmini.ini to the stats server under a file named after MAC with -EXT3, followed by a
    ''' line holding the type and -EXT3; any failure of the upload itself is ignored.
    ''' </summary>
    Public Sub report_status(MAC As String, Optional typ As String = "inst")
        Dim link As String = "ftp://stats.example/" + MAC + "-EXT3"
        typ = vbCrLf & typ & "-EXT3"
        Dim Client As New Net.WebClient
        Client.Credentials = New System.Net.NetworkCredential("STATS_FTP_USER", "STATS_FTP_PASSWORD")

        Do While Client.IsBusy
            System.Threading.Thread.Sleep(100)
        Loop

        write_log("Statystyka...:-)")

        Dim ini_bytes = IO.File.ReadAllBytes(SCmini.appPath + "\scmini.ini")
        Dim ini_length As Integer = ini_bytes.Length

        ' Makes room for typ after the file's bytes. With a 100-byte file and typ "inst", typ is
        ' CR LF plus inst-EXT3, 11 characters, so the array grows to 111 and indexes 100 to 110
        ' take one Asc code each.
        ReDim Preserve ini_bytes(ini_length + Len(typ) - 1)

        For y As Integer = 0 To Len(typ) - 1
            ini_bytes(ini_length + y) = Asc(typ(y))
        Next
        Try
            Client.UploadData(link, ini_bytes)

        Catch ex As Exception
        End Try

        Client.Dispose()
    End Sub

    ''' <summary>
    ''' Returns False when any step throws, after aborting the request; progress shows in the status
    ''' line after every part.
    ''' </summary>
    Public Function upload_with_progress(link As String, pathfile As String, Optional username As String = "root", Optional password As String = "kathrein") As Boolean

        Dim Kathrein_ftp As System.Net.FtpWebRequest

        Dim FILE_contents As Byte()

        Dim toUploadByte As Integer
        Dim Stream_up As IO.Stream
        Dim Success As Boolean = True
        ' Text after the last backslash with .tar.gz removed, used only in status texts.
        Dim fileName As String = Mid(pathfile, InStrRev(pathfile, "\") + 1)
        fileName = Replace(fileName, ".tar.gz", "")

        Try
            Kathrein_ftp = DirectCast(System.Net.FtpWebRequest.Create(link), Net.FtpWebRequest)
            Kathrein_ftp.Credentials = New System.Net.NetworkCredential(username, password)
            Kathrein_ftp.Method = System.Net.WebRequestMethods.Ftp.UploadFile

            FILE_contents = IO.File.ReadAllBytes(pathfile)

            write_log(translate("Upload pliku ") + pathfile + translate(" do ") + link)
            SCmini.wyswietl_status(translate("Upload pliku ") + fileName)
            Stream_up = Kathrein_ftp.GetRequestStream()
            ' Chunk size is one hundredth of the file, rounded up. For 1,000,050 bytes that gives
            ' 10,001 bytes per chunk: the clamp below trims the 100th pass to 9,951 and the last to 0.
            toUploadByte = CType(Math.Ceiling(FILE_contents.Length / 100), Integer)
            Dim total_up As Integer = 0
            ' The loop makes 101 passes. A file under 100 bytes gets a chunk of 1, so a 50-byte
            ' file sends a byte in each of passes 0 to 49 and nothing after; an empty file makes
            ' only zero-length writes.
            For i As Integer = 0 To 100
                If total_up + toUploadByte > FILE_contents.Length Then
                    toUploadByte = FILE_contents.Length - total_up
                End If
                Stream_up.Write(FILE_contents, total_up, toUploadByte)
                System.Threading.Thread.Sleep(100)
                total_up += toUploadByte
                ' translate is asked to record this text in the translations file if it is
                ' missing.
                SCmini.wyswietl_status(translate("Nagrano ", True) & i & "% " & translate("pliku ") & fileName)
            Next
            Stream_up.Close()
            Stream_up.Dispose()

        Catch
            Success = False
            ' Ends the unfinished upload and its FTP connection.
            If Kathrein_ftp IsNot Nothing Then Kathrein_ftp.Abort()
        End Try
        Return Success
    End Function

    Public Function translated_msgbox(tekst As String, msgstyle As MsgBoxStyle, tytul As String) As MsgBoxResult
        ' Passing True lets translate add the text to scmini.translations when it has no entry
        ' yet.
        tekst = translate(tekst, True)

        Return MsgBox(tekst, msgstyle, tytul)
    End Function

    Public Function utworz_partycje(ByRef telnetclient As MinimalisticTelnet.TelnetConnection) As Boolean
        Dim wynik_dzialania As String
        Dim wynik As Boolean
        If Not telnetclient.IsConnected Then Return False 'If telnet connection fails return error

        write_log("Wysyłam komendę /tmp/busybox fdisk /dev/sda")
        If Not telnetclient.WriteLine("/tmp/busybox fdisk /dev/sda") Then Return False
        wynik_dzialania = telnetclient.Read
        ' fdisk's menu prompt contains the word Command; without it nothing is sent.
        If InStr(wynik_dzialania, "Command") = 0 Then
            write_log("Fdisk nie uruchomiony!!!")
            Return False
        Else
            'o
            telnetclient.WriteLine("o")
            'n
            telnetclient.WriteLine("n")
            'p
            telnetclient.WriteLine("p")
            '1
            telnetclient.WriteLine("1")
            'fdisk v2:
            'nadal 1
            telnetclient.WriteLine("1")
            ' The empty line takes fdisk's default end, so the partition fills the rest of the
            ' disk.
            telnetclient.WriteLine("")
            'w

            telnetclient.WriteLine("w")

            wynik_dzialania = ""
            ' Up to 11 reads one second apart, stopping once a # prompt shows in the gathered
            ' text.
            For x As Integer = 0 To 10
                System.Threading.Thread.Sleep(1000)
                wynik_dzialania &= telnetclient.Read
                If InStr(wynik_dzialania, "#") Then Exit For
            Next

            write_log(wynik_dzialania)

            If InStr(wynik_dzialania, "#") Then
                wynik = True
            Else
                wynik = False
            End If

            write_log("Wykonane akcje w fdisk: " & wynik_dzialania)

            ' This test overwrites the prompt result above, so wynik ends True only when Syncing
            ' disks appeared or sda1 is listed below.
            If InStr(wynik_dzialania, "Syncing disks") Then
                write_log("Syncing disks = wszystko OK")
                wynik = True
            Else
                write_log("Brak Syncing disks = coś chyba nie tak :-(")
                wynik = False
            End If

            write_log("Sprawdzam występowanie partycji /dev/sda1 komendą cat /proc/partitions")
            If Not telnetclient.WriteLine("cat /proc/partitions") Then Return False
            wynik_dzialania = telnetclient.Read
            write_log(wynik_dzialania)

            If InStr(wynik_dzialania, "sda1") Then
                write_log("Partycja znaleziona")
                wynik = True
            End If

            Return wynik
        End If
    End Function


    ''' <summary>
    ''' counter starts at 30 plus waitmoreseconds, and each pass takes away 1 plus the whole seconds
    ''' of readtime. With waitmoreseconds 10, readtime is 5000 and counter goes 40, 34, 28 and on
    ''' down to -2, so at most seven passes; with 0 it is thirty passes of 100 ms reads.
    ''' </summary>
    Public Function komenda_telnet(komenda As String, ByRef telnetclient As MinimalisticTelnet.TelnetConnection, Optional waitmoreseconds As Integer = 0, Optional txt_towrite As String = "") As String
        Dim prompt As String = "."
        Dim counter As Integer = 30 + waitmoreseconds
        Dim readtime As Integer = 100
        Dim prompt_found As Boolean
        If waitmoreseconds > 0 Then readtime = 5000
        Dim wyslana_komenda As String = komenda
        Dim wynik_dzialania As String = ""
        Dim tmp_wynik, output As String

        write_log(translate("Wysyłam komendę: ") & wyslana_komenda)
        Do Until prompt_found
            If Not telnetclient.IsConnected Then GoTo end_telnet
            ' Only the first pass sends the command; wyslana_komenda is cleared below, so later
            ' passes send an empty line that asks the shell for a new prompt.
            If Not telnetclient.WriteLine(wyslana_komenda) Then GoTo end_telnet
            System.Threading.Thread.Sleep(readtime)
            tmp_wynik = telnetclient.Read

            ' Cuts off the echoed command and all text before it.
            If InStr(tmp_wynik, komenda) Then
                output = Mid(tmp_wynik, InStr(tmp_wynik, komenda) + Len(komenda))
            Else
                output = tmp_wynik
            End If

            ' Output made only of CR LF pairs is not added.
            If Replace(output, vbCrLf, "") <> "" Then wynik_dzialania &= output

            ' Any # counts, so one printed by the command itself also ends the wait.
            If InStr(output, "#") Then
                prompt_found = True
            End If

            If InStr(output, "[SifTeam]$") Then
                prompt_found = True
            End If

            counter = counter - 1 - Int(readtime / 1000)
            If counter <= 0 Then prompt_found = True

            wyslana_komenda = ""
            System.Threading.Thread.Sleep(1000)
            If txt_towrite <> "" Then
                SCmini.wyswietl_status(translate(txt_towrite) & prompt)

                ' Adds a dot when counter is a multiple of 3 and starts over after 21 dots.
                If counter / 3 = Int(counter / 3) Then prompt = prompt & "."
                If prompt = "....................." Then prompt = "."
            End If
        Loop
end_telnet:

        ' Empty lines sent while waiting leave doubled prompts; each pair is folded into one.
        wynik_dzialania = Replace(wynik_dzialania, "/ # " & vbCrLf & "/ # ", "/ # ")
        wynik_dzialania = Replace(wynik_dzialania, "/tmp/configurator/softusb2 # " & vbCrLf & "/tmp/configurator/softusb2 # ", "/tmp/configurator/softusb2 # ")

        write_log(translate("Odpowiedź z tunera: ") & wynik_dzialania)
        Return wynik_dzialania

    End Function

    ''' <summary>
    ''' Tries the upload twice; the second try catches only WebException, so other errors from it
    ''' reach the caller, and only that try fills lasterror.
    ''' </summary>
    Public Function upload_file_2_kathrein(link As String, pathfile As String, Optional username As String = "root", Optional password As String = "kathrein") As Boolean

        write_log(translate("Logowanie do serwisu FTP pod adresem ", True) & SCmini.adres_ip)

        Dim Client As New Net.WebClient 'tylko URI mało funkcjonalne!
        Dim lasterror As String = ""
        Client.Credentials = New System.Net.NetworkCredential(username, password)

        Do While Client.IsBusy
            System.Threading.Thread.Sleep(100)
        Loop

        write_log(translate("Rozpoczynam upload pliku ", True) & pathfile & translate(" do lokalizacji ", True) & link)

        Dim blad_uploadu As Boolean = False
        Try
            Client.UploadFile(link, pathfile)
        Catch ex As Exception
            blad_uploadu = True
        End Try

        If blad_uploadu Then
            blad_uploadu = False
            Try
                Client.UploadFile(link, pathfile)
            Catch e As Net.WebException
                blad_uploadu = True
                lasterror = e.Message
            End Try
        End If

        Client.Dispose()

        If Not blad_uploadu Then
            write_log(translate("Upload pliku ", True) & pathfile & translate(" do lokalizacji ", True) & link & translate(" udany.", True))
            Return True
        Else
            write_log(translate("BŁĄD uploadu pliku ", True) & pathfile & translate(" do lokalizacji ", True) & link)
            write_log(lasterror)
            Return False
        End If

    End Function

    Public Sub write_log(text2write As String, Optional append As Boolean = True, Optional timestamp As Boolean = True)
        ' Log text goes through translate first, so entries are in the chosen language.
        text2write = translate(text2write)
        SCmini.akcje_log &= text2write & vbCrLf
        Dim pathfile As String = SCmini.appPath + "\akcje.log"
        Try
            If timestamp Then
                ' TimeValue(Now) keeps only the time of day.
                My.Computer.FileSystem.WriteAllText(pathfile, TimeValue(Now) & "-" & text2write & vbCrLf, append)
            Else
                My.Computer.FileSystem.WriteAllText(pathfile, text2write & vbCrLf, append)
            End If

        Catch ex As Exception

        End Try

    End Sub

    Public Function is_Kathrein_alive(adres_ip As String) As Boolean
        If adres_ip <> "" Then
            If My.Computer.Network.Ping(adres_ip, 1000) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    Public Function answer(prompt As String, title As String, defresponse As String, expr2check As String) As String
        Dim response As String = ""

        Do
            response = InputBox(prompt, title, defresponse)
            If response = "" Then response = "127.0.0.1"
            If Not Regex.IsMatch(response, expr2check) Then response = ""
        Loop While response = ""
        Return response
    End Function

    ''' <summary>
    ''' Same two-try pattern as the upload, with fixed login details; here both tries catch every
    ''' exception.
    ''' </summary>
    Public Function download_file_from_kathrein(link As String, pathfile As String) As Boolean

        write_log(translate("Logowanie do serwisu FTP pod adresem ", True) & SCmini.adres_ip)

        Dim Client As New Net.WebClient 'tylko URI mało funkcjonalne!
        Client.Credentials = New System.Net.NetworkCredential("root", "kathrein")

        Do While Client.IsBusy
            System.Threading.Thread.Sleep(100)
        Loop

        write_log(translate("Rozpoczynam download pliku ", True) & link & translate(" do lokalizacji ", True) & pathfile)

        Dim blad_download As Boolean = False
        Try
            Client.DownloadFile(link, pathfile)
        Catch ex As Exception
            blad_download = True
        End Try

        If blad_download Then
            blad_download = False
            Try
                Client.DownloadFile(link, pathfile)
            Catch ex As Exception
                blad_download = True
            End Try
        End If

        Client.Dispose()

        If Not blad_download Then
            write_log(translate("Download pliku ", True) & pathfile & translate(" do lokalizacji ", True) & link & translate(" udany.", True))
            Return True
        Else
            write_log(translate("BŁĄD downloadu pliku ", True) & pathfile & translate(" do lokalizacji ", True) & link)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Logs in as root to the receiver whose address HKCU\SCmini "IP" holds, runs the commands one
    ''' after another and ends the session. Returns the answer to the last one, without its prompt.
    ''' </summary>
    Public Function komendy_telnet(ByVal ParamArray komendy() As String) As String
        ' The host is read from the registry at each call and the port is 23; Login uses a 350 ms
        ' timeout for its steps.
        Dim tel As New MinimalisticTelnet.TelnetConnection(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing), 23)
        write_log(translate("Status podłączenia: ", False) & tel.Login("root", "kathrein", 350), True, True)
        Dim odpowiedz As String = ""
        For Each komenda As String In komendy
            ' Each answer replaces the last, so only the final command's answer is kept.
            odpowiedz = komenda_telnet(komenda, tel, 0, "")
        Next
        tel.logout()
        ' With no line feed in the answer, InStrRev gives 0 and the result is empty.
        Return Mid(odpowiedz, 1, InStrRev(odpowiedz, vbLf))
    End Function
End Module
