' Installs an uploaded image archive onto a tuner's USB partition and can register it as boot slot
' 2. It first settles on a reachable IP address, either saved in the registry or entered by the
' user, and then logs in over telnet. Files go over FTP and shell commands go over telnet, in a
' fixed order: find the partition, mount it, prepare the folders, upload, extract and set the boot
' entry. Each failed step logs out and ends the sub. Version text and status are shared through
' fields on SCmini.
Imports Softusb2_lite.MinimalisticTelnet

Module update

    Public Sub only_update_e2(ByVal soft_2_upload As String, Optional ByVal img_folder As String = "E2_mod_WELVIZO.image", Optional ByVal change_bootmenu As Boolean = True)

        Dim KathIP As String = ""
        Dim AktualnyKat As String = Mid(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase), 7)
        'sprawdzamy, czy mamy w rejestrze zapisany IP tunera
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing) Is Nothing Then
            KathIP = ""
        Else
            KathIP = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing)
        End If

        Dim wyrazenie As String = translate("Podaj adres IP tunera:", False)

        ' The saved IP is tested first, and the user is only prompted when that test fails.
        GoTo sprawdz_ip

nowy_ip:

        ' The last argument is a dotted-quad pattern (four groups of 1 to 3 digits), used to check
        ' what the user types.
        KathIP = answer(wyrazenie, "Konfiguracja PKToolbox", "", "\b(?:\d{1,3}\.){3}\d{1,3}\b")

        ' This is reassigned after the first prompt, so any repeated prompt shows the error text
        ' instead.
        wyrazenie = translate("Podano błędny adres IP. Spróbuj jeszcze raz, lub zostaw puste pole, aby wyjść z programu:", False) & vbCrLf

        'test poprawnosci IP
        If KathIP = "127.0.0.1" Then
            write_log(translate("Adres IP nie podany, przerywam pracę!!!", False), True, True)
            MsgBox(translate("Adres IP nie podany, przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Exit Sub
        End If

sprawdz_ip:

        If Not is_Kathrein_alive(KathIP) Then GoTo nowy_ip

        write_log(translate("Sprawdzanie podanego adresu IP: ", False) & KathIP, True, True)

        ' This is a second reachability check after logging; failing it here aborts rather than
        ' prompting again.
        If Not is_Kathrein_alive(KathIP) Then
            write_log(translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), True, True)
            MsgBox(translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Exit Sub
        End If

        ' The IP is saved only once it has passed the checks, so the next run starts from a known
        ' working address.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "IP", KathIP)

        Dim is_uploaded As Boolean

        ' The version starts as the file name after the last backslash. The loop then keeps the
        ' first 4-character run that IsNumeric accepts. For example, "E2_5012_mod.tar.gz" is
        ' tested at i=1 "E2_5", i=2 "2_50", i=3 "_501", and at i=4 gives "5012".
        SCmini.wersja_softu = Mid(soft_2_upload, InStrRev(soft_2_upload, "\") + 1)

        For i = 1 To Len(SCmini.wersja_softu) - 3
            If IsNumeric(Mid(SCmini.wersja_softu, i, 4)) Then
                SCmini.wersja_softu = Mid(SCmini.wersja_softu, i, 4)
                Exit For
            End If
        Next

        ' If no numeric run was found, the user types the version. An empty answer later selects
        ' the fixed boot label.
        If Not IsNumeric(SCmini.wersja_softu) Then SCmini.wersja_softu = InputBox("Podaj wersję E2:", SCmini.tytul_aplikacji)
        SCmini.TextBoxstatus.Visible = True
        SCmini.Refresh()

        SCmini.wyswietl_status(translate("Logowanie do tunera...", False), True)

        Dim Kathrein As New TelnetConnection(KathIP, 23)

        Dim logged_in As String

        logged_in = Kathrein.Login("root", "kathrein", 350)

        write_log(translate("Status podłączenia: ", False) & logged_in, True, True)

        Dim odpowiedz As String = ""

        odpowiedz = komenda_telnet("ps", Kathrein, 0, "")

        ' "./pvrmain" in the ps output marks the running receiver process. An irsend command is
        ' sent, then after 3 s ps is checked again, and only a warning is shown if the process is
        ' still there.
        If InStr(odpowiedz, "./pvrmain") Then
            write_log(translate("Tuner jest uruchomiony, próbuję go wyłączyć...", False), True, True)
            odpowiedz = komenda_telnet("/data/bin/irsend SEND_RELAY '000000002290000c 00 STAND_BY' RC660", Kathrein, 0, "")
            System.Threading.Thread.Sleep(3000)
            odpowiedz = komenda_telnet("ps", Kathrein, 0, "")
            If InStr(odpowiedz, "./pvrmain") Then
                write_log(translate("Tuner jest uruchomiony!!!", False), True, True)
                MsgBox(translate("Tuner jest uruchomiony. Może to zakłócić działanie programu", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Else
                write_log(translate("Tuner jest w trybie standby.", False), True, True)
            End If
        Else
            write_log(translate("Tuner jest w trybie standby.", False), True, True)
        End If

        ' The %2f makes the FTP path absolute (/tmp) rather than relative to the login directory.
        ' The helper is uploaded, made executable, run once and then deleted.
        is_uploaded = upload_file_2_kathrein("ftp://" & KathIP & "/%2ftmp/findfs", AktualnyKat & "\files\findfs", "root", "kathrein")

        If Not is_uploaded Then
            write_log(translate("Nieudany uplad pliku findfs. Kończę pracę...", False), True, True)
            MsgBox(translate("Nieudany uplad pliku findfs. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            Kathrein.logout()
            Exit Sub
        End If

        komenda_telnet("chmod 755 /tmp/findfs", Kathrein, 0, "")

        odpowiedz = komenda_telnet("/tmp/findfs LABEL=UFS910", Kathrein, 0, "")
        Dim partycja As String
        ' The device path is cut from "/dev/sd" up to the next line feed, then CR, LF and spaces
        ' are stripped. For example, "/dev/sda1\r\n" gives "/dev/sda1". A line feed must follow
        ' the path.
        If InStr(odpowiedz, "/dev/sd") Then
            partycja = Mid(odpowiedz, InStr(odpowiedz, "/dev/sd"))
            partycja = Mid(partycja, 1, InStr(partycja, vbLf) - 1)
            partycja = Replace(partycja, vbCr, "")
            partycja = Replace(partycja, vbLf, "")
            partycja = Trim(partycja)
            write_log(translate("Partycja UFS910 znaleziona na urządzeniu ", False) & partycja, True, True)
        Else
            write_log(translate("Partycja UFS910 nie znaleziona. Kończę pracę...", False), True, True)
            MsgBox(translate("Partycja z SoftUSB2 nie znaleziona. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            Kathrein.logout()
            Exit Sub
        End If

        komenda_telnet("rm -f /tmp/findfs", Kathrein, 0, "")

        SCmini.wyswietl_status(translate("Montowanie partycji...", False), True)

        komenda_telnet("mkdir /tmp/configurator", Kathrein, 0, "")
        ' The partition is mounted as ext3 on /tmp/configurator. An "images" entry in its listing
        ' is the only proof that the mount worked.
        komenda_telnet("mount " & partycja & " /tmp/configurator -t ext3", Kathrein, 0, "")

        odpowiedz = komenda_telnet("ls /tmp/configurator", Kathrein, 0, "")

        If InStr(odpowiedz, "images") < 1 Then
            translated_msgbox("Błąd montowania urządzenia. Kończę pracę...", MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Kathrein.logout()
            Exit Sub
        End If

        SCmini.wyswietl_status(translate("Przygotowanie katalogów...", False), True)

        If InStr(odpowiedz, "archives") < 1 Then
            write_log("Brak katalogu archives, zakładam...", True, True)
            komenda_telnet("mkdir /tmp/configurator/archives", Kathrein, 0, "")
        End If

        komenda_telnet("rm -f /tmp/configurator/archives/E2_mod_WELVIZO.tar.gz", Kathrein, 0, "")

        ' The name is quoted so spaces or quotes stay one argument. The grep anchors at both ends,
        ' so only the folder itself is listed.
        odpowiedz = komenda_telnet("ls -1 /tmp/configurator/images | grep " & quote_sh("^" & img_folder & "$"), Kathrein, 0, "")

        ' This relies on the anchored grep having printed the folder name only when it exists.
        If InStr(odpowiedz, img_folder) < 1 Then
            write_log("Brak katalogu " & img_folder & ", zakładam...", True, True)
            komenda_telnet("mkdir " & quote_sh("/tmp/configurator/images/" & img_folder), Kathrein, 0, "")
        Else
            write_log("Katalog E2_mod_WELVIZO istnieje, kasuję jego zawartość...", True, True)
            komenda_telnet("rm -fr " & quote_sh("/tmp/configurator/images/" & img_folder) & "/*", Kathrein, 0, "")
        End If

        odpowiedz = komenda_telnet("ls " & quote_sh("/tmp/configurator/images/" & img_folder), Kathrein, 0, "")
        ' Everything from the last line feed onward is dropped, removing the reply's final line.
        ' Anything left over means the folder still has files.
        odpowiedz = Mid(odpowiedz, 1, InStrRev(odpowiedz, vbLf) - 1)
        odpowiedz = Replace(odpowiedz, vbCr, "")

        If Len(odpowiedz) > 0 Then
            translated_msgbox(translate("Katalog ", False) & img_folder & translate(" nie został poprawnie wyczyszczony. Spróbuj go skasować ręcznie poprzez FTP i ponów próbę instalacji", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            Kathrein.logout()
            Exit Sub
        End If

        SCmini.wyswietl_status("Nagrywanie E2 mod WELVIZO", True)

        ' The archive is written into archives on the mounted partition and extracted from there.
        ' The tar call is the only command given a non-zero third argument and a status label.
        is_uploaded = upload_with_progress("ftp://" & KathIP & "/%2ftmp/configurator/archives/E2_mod_WELVIZO.tar.gz", soft_2_upload, "root", "kathrein")

        If Not is_uploaded Then
            write_log(translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), True, True)
            MsgBox(translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            Kathrein.logout()
            Exit Sub
        End If

        'synchronizacja
        komenda_telnet("sync", Kathrein, 0, "")

        SCmini.wyswietl_status("Rozpakowywanie E2", True)

        ' The -C option extracts into the image folder, and the trailing slash keeps it a
        ' directory path.
        komenda_telnet("tar -xzf /tmp/configurator/archives/E2_mod_WELVIZO.tar.gz -C " & quote_sh("/tmp/configurator/images/" & img_folder & "/"), Kathrein, 60, "Rozpakowywanie E2 ")

        'synchronizacja
        komenda_telnet("sync", Kathrein, 0, "")

        ' Without the boot menu change, the sub only logs out. The summary message and the status
        ' report happen only in the other branch.
        If change_bootmenu = False Then
            SCmini.wyswietl_status(translate("", False), True)
            Kathrein.logout()
        Else
            SCmini.wyswietl_status(translate("Modyfikuję BootMENU...", False), True)
            komenda_telnet("cd /tmp/configurator/softusb2", Kathrein, 0, "")

            ' When the version is empty, slot 2 gets a fixed label; otherwise the version is
            ' appended to it.
            If SCmini.wersja_softu = "" Then
                odpowiedz = komenda_telnet("./softusb2.sh set image 2 'WELVIZO Enigma2' e2 partdir " & quote_sh("/images/" & img_folder) & " UFS910", Kathrein, 0, "")
            Else
                ' Boot slot 2 gets a label such as "WELVIZO E2-5012".
                odpowiedz = komenda_telnet("./softusb2.sh set image 2 " & quote_sh("WELVIZO E2-" & SCmini.wersja_softu) & " e2 partdir " & quote_sh("/images/" & img_folder) & " UFS910", Kathrein, 0, "")
            End If

            odpowiedz = komenda_telnet("./softusb2.sh status", Kathrein, 0, "")

            komenda_telnet("sync", Kathrein, 0, "")

            Kathrein.logout()

            Dim komunikat As String = translate("Instalacja Enigma2 mod WELVIZO na SoftUSB2 zakończona. Uruchom tuner, aby aktywować BootMENU", False) & vbCrLf

            komunikat += vbCrLf & translate("W przypadku problemów z uruchomieniem tunera wyjmij pendrive. Tuner powinien uruchomić się normalnie.", False)
            komunikat += vbCrLf & translate("Gdy BootMENU się nie aktywuje prawdopodobnie nie używasz standardowego U-boota.", False)
            komunikat += vbCrLf & translate("Pamiętaj! Prosząc o pomoc zawsze załączaj plik 'akcje.log'", False)

            ' Every occurrence of "Enigma2" in the translated message gains the version, e.g.
            ' "Enigma2 v.5012".
            If SCmini.wersja_softu <> "" Then
                komunikat = Replace(komunikat, "Enigma2", "Enigma2 v." & SCmini.wersja_softu)
            End If

            MsgBox(komunikat, MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)

            SCmini.wyswietl_status(translate("Kończenie...", False), True)

            Dim macaddr As String

            ' The MAC is taken from the text after "MAC:" in akcje_log up to the next CR. Spaces
            ' are removed and colons become underscores, e.g. " 00:1A:2B\r" gives "00_1A_2B".
            macaddr = Trim(Mid(SCmini.akcje_log, InStr(SCmini.akcje_log, "MAC:") + 4))
            macaddr = Trim(Mid(macaddr, 1, InStr(macaddr, vbCr) - 1))
            macaddr = Replace(macaddr, " ", "")
            macaddr = Replace(macaddr, ":", "_")
            ' The report is sent only when SCmini.statystyka is set.
            If SCmini.statystyka Then
                report_status(macaddr, "update")
            End If

            SCmini.TextBoxstatus.Visible = False

        End If

    End Sub

    ''' <summary>
    ''' The text is wrapped in single quotes so the shell sees one literal argument. Each inner
    ''' quote becomes '\'' (close, escaped quote, reopen), so it's becomes 'it'\''s'.
    ''' </summary>
    Public Function quote_sh(ByVal tekst As String) As String
        Return "'" & Replace(tekst, "'", "'\''") & "'"
    End Function

End Module
