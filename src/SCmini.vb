''' <summary>
''' Main window of an installer that puts an E2 image onto a USB or SATA disk attached to a
''' receiver, doing all the work remotely over telnet and FTP. The install handler takes the user
''' through a chain of message boxes and checks that the receiver answers. It then uploads helper
''' binaries to /tmp, creates and formats a partition labelled UFS910, unpacks softusb2.tar.gz onto
''' it, copies the chosen image archive and configures network, device and boot menu through
''' softusb2.sh. The update handler reuses an existing UFS910 partition and replaces only the image
''' and its boot entry. Public fields such as adres_ip, wersja_softu, typ_pvr and language hold
''' state for one run. The HKCU\SCmini registry key keeps the last good address, the installer
''' version and an EXT3 marker, and scmini.ini and scmini.translations are read at load so that
''' LANG.translate works before any other text is shown.
''' </summary>
Public Class SCmini


    ''' <summary>
    ''' Set in SCmini_Load from the assembly location; every helper upload reads its local file as
    ''' appPath &amp; "\files\...", so Load must run before any install or update.
    ''' </summary>
    Public appPath As String 'moja sciezka instalacyjna
    Public tmptekst As String
    Public adres_ip As String = "" 'adres ip podany jako argument
    ''' <summary>
    ''' Set by the install wizard to pvr202, pvr106, pvr105 or pvr107 and passed unchanged to
    ''' "softusb2.sh set flash" and "set image 1"; only pvr202 adds the extra bootargs environment
    ''' entry.
    ''' </summary>
    Public typ_pvr As String = "" 'typ oprogramowania we flash: pvr202-welvizo2.02.X, pvr107-AAF3.0, pvr105-AAF2.0
    Public nazwa_softu As String = "E2_mod_WELVIZO"
    ''' <summary>
    ''' Holds the four-character version found in the image file name, or whatever the user typed;
    ''' when empty, the boot entry and final message use a generic label. It is also written as the
    ''' second line of scmini.ini when the language changes.
    ''' </summary>
    Public wersja_softu As String = ""
    Public Const wersja_instalatora As String = " v. 0.7"
    Public tytul_aplikacji As String = "E2 instalator dla Kathrein/Octagon"
    ''' <summary>
    ''' Appended directly after "2nd" in the "softusb2.sh install" command, so with the default
    ''' empty value the command is "install 2nd".
    ''' </summary>
    Public t4_uboot As String = "" 'do ewentualnego wyboru odpowiedniego pliku u-boota
    Public demo As Boolean = False  'do multila
    Public language As String = "PL" 'domyslny jezyk
    ''' <summary>
    ''' Read after a completed install, where the text after its first "MAC:" is taken as the
    ''' receiver's MAC address; this class only reads it.
    ''' </summary>
    Public akcje_log As String = "" 'takoze do multila
    ''' <summary>
    ''' The install handler appends the flash software name and sends the result, single-quoted, as
    ''' the label of boot menu entry 1.
    ''' </summary>
    Public bootmenuitem1 As String = "Flash " 'zmienna dla bootMENU aby wyswietlal najpierw "Flash WELVIZO 1.07 WELVIZO1.07,pl
    Public statystyka As Boolean = False

    ''' <summary>
    ''' Runs the whole install as one sequence on the UI thread: questions, image file, version,
    ''' flash software, receiver address, disk checks, partition and format, softusb2 unpack, image
    ''' upload, network and boot menu settings, then a MAC check. Every failure logs a message,
    ''' shows it, logs out of telnet if a session is open, and leaves the Sub, so a run either
    ''' reaches the end or stops at the first failed step.
    ''' </summary>
    Private Sub buttoninstalacja_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttoninstalacja.Click

        ' Reset on every click because the branches below append with &=. Without it a second run
        ' would give "Flash WELVIZO 2,02AAF 2,0".
        bootmenuitem1 = "Flash " 'zmienna dla bootMENU aby wyswietlal najpierw "Flash WELVIZO 1.07 WELVIZO1.07,pl
        ' The language box and receiver radios are hidden so the choice cannot change mid-run;
        ' after OCTAN.box_install returns, two radios are shown again, while the IPBOX branch
        ' leaves them hidden.
        ComboBoxlanguage.Visible = False
        Radio_kathrein.Visible = False
        Radio_ipbox.Visible = False
        Radio_Octan.Visible = False
        If Radio_ipbox.Checked = True Then
            IPBOX.ipbox_install()
            Exit Sub
        ElseIf Radio_Octan.Checked = True Then
            OCTAN.box_install()
            Radio_kathrein.Visible = True
            Radio_Octan.Visible = True
            Exit Sub
        End If

        ' Nothing on the receiver has been touched yet, so answering No here only logs the exit.
        Dim pytanie As String = LANG.translate("Ten instalator pomoże Ci zainstalować E2 na partycji EXT3/FAT z wykorzystaniem SoftUSB2.", False)
        pytanie &= vbNewLine & LANG.translate("Został napisany z myślą o MYŚLĄCYCH użytkownikach.", False)
        pytanie &= vbNewLine & LANG.translate("Do poprawnego działania muszą być spełnione następujące (standardowe) wymagania:", False)
        pytanie &= vbNewLine & LANG.translate("- Zainstalowany we flashu soft: WELVIZO 2.02.X (Eksperymentalnie), WELVIZO 1.07.X, AAF 2/3,", False)
        pytanie &= vbNewLine & LANG.translate("- Sieć i adres MAC w tunerze musi być poprawnie skonfigurowana,", False)
        pytanie &= vbNewLine & LANG.translate("- nazwa użytkownika (login) musi być root,", False)
        pytanie &= vbNewLine & LANG.translate("- hasło użytkownika musi być kathrein.", False)
        pytanie &= vbNewLine & vbNewLine & LANG.translate("Czy chcesz kontynuować?", False)
        Dim odp As MsgBoxResult = MsgBox(pytanie, MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
        If odp = MsgBoxResult.No Then
            write_log(LANG.translate("Wyjście z aplikacji na życzenie użytkownika", False), True, True)
            Exit Sub
        End If


        Dim ustawienia_odp As MsgBoxResult
        Dim odpowiedz, nazwa_image, podaj_ip As String
        Dim adres_bramy, adres_maski As String
        Dim czyFAT As Boolean = False
        Dim typ_usb As String = "usb"
        Dim typ_usb_odp As MsgBoxResult

        'okno powitalne
        pytanie = LANG.translate("UWAGA: W przypadku wystąpienia jakichkolwiek problemów z wykorzystaniem programu, prosimy postępować zgodnie z opisem w pliku akcje.log", False)
        pytanie &= vbNewLine & vbNewLine & LANG.translate("Kluczowym dla poprawności działania programu, jest wykonywanie WSZYSTKICH opisanych kroków, nawet, jeśli wydają się niepotrzebne.", False)
        MsgBox(pytanie, MsgBoxStyle.Exclamation, tytul_aplikacji)

        ' EXT3 is offered first and FAT only when EXT3 is refused; refusing both ends the run.
        ' czyFAT then selects the formatter, mount type, unpack versus mkimage, swap creation and
        ' the softusb2 device setting.
        ustawienia_odp = MsgBox(LANG.translate("Czy chcesz wykonać instalację na EXT3?", False), MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
        If ustawienia_odp = MsgBoxResult.No Then
            ustawienia_odp = MsgBox("Czy chcesz wykonać instalację na FAT?" & vbNewLine & LANG.translate("UWAGA: wielkość pendirve nie może przekroczyć 32GB!", False), MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
            If ustawienia_odp = MsgBoxResult.No Then
                write_log(LANG.translate("Wyjście z aplikacji na życzenie użytkownika", False), True, True)
                Exit Sub
            Else
                write_log(LANG.translate("Wybrano instalację dla FAT", False), True, True)
                czyFAT = True
            End If
        End If

        ' The USB/SATA question is asked only for EXT3: typ_usb becomes "ide" for SATA and goes
        ' into "set device", while FAT always uses usb; the plug-in prompt further down is also
        ' shown only when typ_usb is "usb".
        If czyFAT = False Then
            typ_usb_odp = MsgBox("Dysk podłączony do złącza USB?" & vbNewLine & "UWAGA: Wybierz NIE jeśli dysk jest podłączony do SATA", MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
            If typ_usb_odp = MsgBoxResult.No Then
                write_log(LANG.translate("Wybrano SATA", False), True, True)
                typ_usb = "ide"
            End If
        End If

        'wybór pliku image
        nazwa_image = image_2_upload()
        If LCase(nazwa_image) = "false" Then Exit Sub
        write_log(LANG.translate("Wybrano instalację: ", False) & nazwa_image, True, True)

        'wersja softu we flash
        Dim j As Integer
        ' Takes the file name after the last backslash and uses its first run of four characters
        ' that IsNumeric accepts, e.g. "image2134.tar.gz" is tried as "imag", "mage", "age2",
        ' "ge21", "e213", then "2134", which is kept; a name shorter than four characters makes
        ' the loop run zero times.
        wersja_softu = Mid(nazwa_image, InStrRev(nazwa_image, "\") + 1)
        For j = 1 To Len(wersja_softu) - 3
            If IsNumeric(Mid(wersja_softu, j, 4)) Then
                wersja_softu = Mid(wersja_softu, j, 4)
                Exit For
            End If
        Next
        ' When no numeric window was found, the variable still holds the whole file name, which is
        ' not numeric, so the user is asked to type the version instead.
        If Not IsNumeric(wersja_softu) Then
            wersja_softu = InputBox(LANG.translate("Podaj wersję E2:", False))
            ' Single quotes are removed because the version is later placed inside a single-quoted
            ' softusb2.sh argument, as in 'WELVIZO E2-2134'.
            wersja_softu = Replace(wersja_softu, "'", "")
        End If

        'typ softu we flash
        ustawienia_odp = translated_msgbox("Czy korzystasz z WELVIZO 2.02.X?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
        If ustawienia_odp = MsgBoxResult.Yes Then
            typ_pvr = "pvr202"
            bootmenuitem1 &= "WELVIZO 2,02"
        Else
            ustawienia_odp = translated_msgbox("Czy korzystasz z WELVIZO 1.07.X?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
            If ustawienia_odp = MsgBoxResult.Yes Then
                typ_pvr = "pvr106"
                bootmenuitem1 &= "WELVIZO 1,07"
            Else
                ustawienia_odp = MsgBox(LANG.translate("Czy korzystasz z AAF 2.0?", False), MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
                If ustawienia_odp = MsgBoxResult.Yes Then
                    typ_pvr = "pvr105"
                    bootmenuitem1 &= "AAF 2,0"
                Else
                    ustawienia_odp = MsgBox(LANG.translate("Czy korzystasz z AAF 3.0?", False), MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
                    If ustawienia_odp = MsgBoxResult.Yes Then
                        typ_pvr = "pvr107"
                        bootmenuitem1 &= "AAF 3,0"
                    Else
                        MsgBox(LANG.translate("Nie potwierdziłeś żadnego oprogramowania, przerywam pracę!!!", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
                        Exit Sub
                    End If
                End If
            End If
        End If
        write_log(LANG.translate("Wybrano typ softu we flash: ", False) & typ_pvr, True, True)


        'podajemy adres ip

        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing) Is Nothing Then
            adres_ip = ""
        Else
            adres_ip = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing)
        End If
        podaj_ip = LANG.translate("Podaj adres IP tunera:", False)
        ' answer receives the prompt, a title, the default and a dotted-quad pattern; its result
        ' is tested for reachability at dalej.
        adres_ip = answer(podaj_ip, "Konfiguracja PKToolbox", adres_ip, "\b(?:\d{1,3}\.){3}\d{1,3}\b")
        ' Control flow: dalej probes the address and jumps back to bad_ip on failure, which asks
        ' again with an empty default and then returns to dalej. The loop repeats until the
        ' receiver answers or answer returns the loopback value tested below, which ends the run.
        GoTo dalej
bad_ip:
        adres_ip = answer(podaj_ip, "Konfiguracja PKToolbox", "", "\b(?:\d{1,3}\.){3}\d{1,3}\b")
        ' Later prompts in the loop use this error text instead of the first prompt.
        podaj_ip = LANG.translate("Podano błędny adres IP. Spróbuj jeszcze raz, lub zostaw puste pole, aby wyjść z programu:", False) & vbCrLf
        If adres_ip = "127.0.0.1" Then
            write_log(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
            Exit Sub
        End If
dalej:
        If Not is_Kathrein_alive(adres_ip) Then GoTo bad_ip
        write_log(LANG.translate("Sprawdzanie podanego adresu IP: ", False) & adres_ip, True, True)
        ' The address is written to the registry only after this probe succeeds, so a wrong
        ' address is never offered as the next default.
        If Not is_Kathrein_alive(adres_ip) Then
            write_log(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
            Exit Sub
        Else
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "IP", adres_ip) 'zapisanie wpisanego ip
        End If

        ' The user unplugs USB devices and cycles the receiver into standby before the third
        ' probe, so the disk found later is the one plugged in at the next prompt.
        MsgBox(LANG.translate("Odłącz wszystkie urządzenia podłączone do portów USB i naciśnij OK", False), MsgBoxStyle.OkOnly, tytul_aplikacji)
        MsgBox(LANG.translate("Uruchom tuner, a następnie ponownie przełącz go w tryb czuwania i naciśnij OK", False), MsgBoxStyle.OkOnly, tytul_aplikacji)
        If Not is_Kathrein_alive(adres_ip) Then
            write_log(LANG.translate("Tuner nie odpowiada na zapytania. Sprawdź, czy w trybie uśpienia widać zegarek na wyświetlaczu. Przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Tuner nie odpowiada na zapytania. Sprawdź, czy w trybie uśpienia widać zegarek na wyświetlaczu. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
            Exit Sub
        End If


        If typ_usb = "usb" Then MsgBox(LANG.translate("Podłącz pendrive do slotu USB tunera i naciśnij OK", False), MsgBoxStyle.OkOnly, tytul_aplikacji)

        ' The status box is shown and the form repainted before the blocking telnet work starts,
        ' otherwise the window would not update until the run ends.
        TextBoxstatus.Visible = True
        Me.Refresh()
        wyswietl_status(LANG.translate("Logowanie do tunera...", False))

        'laczymy sie do tunera
        Dim telnet_kathrein As New MinimalisticTelnet.TelnetConnection(adres_ip, 23)
        Dim logged_in As String
        logged_in = telnet_kathrein.Login("root", "kathrein", 350)

        write_log(LANG.translate("Status podłączenia: ", False) & logged_in, True, True)

        ' ps output is searched twice: webepg.sh and lua processes are killed when webepg appears,
        ' and a running ./pvrmain only triggers a warning, so the run continues either way.
        odpowiedz = komenda_telnet("ps", telnet_kathrein, 0, "")
        If InStr(odpowiedz, "webepg") Then
            komenda_telnet("killall webepg.sh", telnet_kathrein, 0, "")
            komenda_telnet("killall lua", telnet_kathrein, 0, "")
        End If

        If InStr(odpowiedz, "./pvrmain") Then
            write_log(LANG.translate("Tuner jest uruchomiony!!!", False), True, True)
            MsgBox(LANG.translate("Tuner jest uruchomiony. Może to zakłócić działanie programu", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
        Else
            write_log(LANG.translate("Tuner jest w trybie standby.", False), True, True)
        End If

        'sprawdzamy co jest zainstalowane
        wyswietl_status(LANG.translate("Sprawdzanie konfiguracji...", False))
        ' /proc/partitions must mention sda, otherwise no disk is attached and the run stops
        ' before anything is unmounted or written.
        odpowiedz = komenda_telnet("cat /proc/partitions", telnet_kathrein, 0, "")
        If InStr(odpowiedz, "sda") Then
            write_log(LANG.translate("Znaleziono urządzenie /dev/sda", False), True, True)
        Else
            write_log(LANG.translate("Nie znaleziono urządzenia /dev/sda, kończę pracę...", False), True, True)
            MsgBox(LANG.translate("Nie znaleziono urządzenia /dev/sda. Prawdopodobnie nie postąpiłeś zgodnie z instrukcjami. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
            telnet_kathrein.logout()
            Exit Sub
        End If


        ' Only mounts of /dev/sda1 are unmounted; the next check aborts if any sda mount is still
        ' present.
        odpowiedz = komenda_telnet(" mount | grep ""/dev/sda""", telnet_kathrein, 0, "")
        If InStr(odpowiedz, "sda1") Then
            'jest zapewne standardowa partycja
            wyswietl_status(LANG.translate("Odmontowywanie /dev/sda1...", False))
            write_log(LANG.translate("Odmontowywanie /dev/sda1...", False), True, True)
            Dim partycja As String = ""
            ' Each pass starts at the next /dev/sda1 line, unmounts its mount point and cuts the text
            ' after its "type" word. The loop ends when no "/dev/sda1" is left in the remaining text.
            Do While InStr(odpowiedz, "/dev/sda1")
                ' Worked example for the line "/dev/sda1 on /media/x type vfat (rw)": the text
                ' before " type" is "/dev/sda1 on /media/x", the "on" found at position 11 plus 3
                ' gives position 14, so partycja is "/media/x", which is force-unmounted.
                odpowiedz = Mid(odpowiedz, InStr(odpowiedz, "/dev/sda1"))
                partycja = Mid(odpowiedz, 1, InStr(odpowiedz, "type") - 2)
                partycja = Mid(partycja, InStr(odpowiedz, "on") + 3)
                komenda_telnet(" umount -f " & partycja, telnet_kathrein, 0, "")
                odpowiedz = Mid(odpowiedz, InStr(odpowiedz, "type") + 1)
            Loop
        End If

        ' The grep is wider (/dev/sd) but only "sda" is tested, so mounts of other disks do not
        ' stop the run.
        odpowiedz = komenda_telnet(" mount | grep ""/dev/sd""", telnet_kathrein, 0, "")
        If InStr(odpowiedz, "sda") Then
            'cos jest nadal zamontowane a do tego moglo albo jest zabezpieczone haslem
            write_log(LANG.translate("Urządzenie /dev/sda zamontowane i zablokowane, kończę pracę...", False), True, True)
            MsgBox(LANG.translate("Urządzenie /dev/sda jest zamontowane. Prawdopodobnie nie postąpiłeś zgodnie z instrukcjami. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
            telnet_kathrein.logout()
            Exit Sub
        End If

        'Sprawdzamy czy istnieje juz partycja UFS910
        Dim partycja_jest As Boolean = Nothing
        ' The "%2f" in the FTP path is an encoded "/", which makes the path absolute from the root
        ' instead of relative to the FTP login directory, so the file lands in /tmp where telnet
        ' commands expect it.
        Dim is_uploaded As Boolean = upload_file_2_kathrein("ftp://" & adres_ip & "/%2ftmp/findfs", appPath & "\files\findfs", "root", "kathrein")
        ' On a failed upload the session is logged out and the Else below is skipped; because that
        ' Else holds the rest of the install, nothing else runs.
        If is_uploaded = False Then
            write_log("Nieudany uplad pliku findfs. Kończę pracę...", True, True)
            translated_msgbox("Nieudany uplad pliku findfs. Kończę pracę...", MsgBoxStyle.Critical, tytul_aplikacji)
            telnet_kathrein.logout()


        Else
            komenda_telnet("chmod 755 /tmp/findfs", telnet_kathrein, 0, "")
            ' findfs prints the device holding the UFS910 label; only /dev/sda1 counts as a match
            ' here, so a UFS910 label on another disk is treated as not found.
            odpowiedz = komenda_telnet("/tmp/findfs LABEL=UFS910", telnet_kathrein, 0, "")
            If InStr(odpowiedz, "/dev/sda1") Then
                write_log("Partycja rozpoznana", True, True)
                ustawienia_odp = translated_msgbox("Znaleziono partycję UFS910. Czy chcesz ją użyć?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, nazwa_softu)
                If ustawienia_odp = MsgBoxResult.Yes Then
                    partycja_jest = True
                End If
            Else
                write_log("Partycja nierozpoznana trzeba ją utworzyć i sformatować", True, True)

            End If


            'czy formatowanie
            If partycja_jest = False Then
                ustawienia_odp = translated_msgbox("Naciśnij OK aby sformatować dysk i zainstalować E2.", MsgBoxStyle.OkCancel, tytul_aplikacji)
                If ustawienia_odp = MsgBoxResult.Cancel Then
                    telnet_kathrein.logout()
                    Exit Sub
                End If
                wyswietl_status(LANG.translate("Tworzenie partycji...", False))

                is_uploaded = upload_file_2_kathrein("ftp://" & adres_ip & "/%2ftmp/busybox", appPath & "\files\busybox", "root", "kathrein")
                If is_uploaded = False Then
                    write_log(LANG.translate("Nieudany uplad pliku busybox. Kończę pracę...", False), True, True)
                    MsgBox(LANG.translate("Nieudany uplad pliku busybox. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
                    telnet_kathrein.logout()
                    Exit Sub

                End If

                write_log(LANG.translate("Podłączanie do serwisu telnet pod adresem: ", False) & adres_ip, True, True)
                komenda_telnet("chmod 755 /tmp/busybox", telnet_kathrein, 0, "")

                If Not utworz_partycje(telnet_kathrein) Then
                    write_log(LANG.translate("Błąd tworzenia partycji, kończę pracę!!!", False), True, True)
                    MsgBox(LANG.translate("Błąd tworzenia partycji, kończę pracę!!!", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
                    telnet_kathrein.logout()
                    Exit Sub

                End If
                write_log(LANG.translate("Partycja założona poprawnie, formatowanie...", False), True, True)
                komenda_telnet("rm -f /tmp/busybox", telnet_kathrein, 0, "")
            End If


            'formatujemy
            wyswietl_status("Formatowanie partycji")
            ' Both formatters write the label UFS910 on /dev/sda1, which the following findfs
            ' check and "softusb2.sh set device ... UFS910" depend on.
            If czyFAT = True Then
                is_uploaded = upload_file_2_kathrein("ftp://" & adres_ip & "/%2ftmp/mkdosfs", appPath & "\files\mkdosfs", "root", "kathrein")
            Else
                is_uploaded = upload_file_2_kathrein("ftp://" & adres_ip & "/%2ftmp/mkfs.ext3", appPath & "\files\mkfs.ext3", "root", "kathrein")
            End If
            If is_uploaded = False Then
                write_log(LANG.translate("Nieudany uplad pliku mkdosfs. Kończę pracę...", False), True, True)
                MsgBox(LANG.translate("Nieudany uplad pliku mkdosfs. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
                telnet_kathrein.logout()
                Exit Sub

            Else
                If czyFAT = True Then
                    komenda_telnet("chmod 755 /tmp/mkdosfs", telnet_kathrein, 0, "")
                    ' Long commands pass a wait of 120 and a status text to komenda_telnet, while
                    ' short ones pass 0 and empty text.
                    komenda_telnet("/tmp/mkdosfs -n UFS910 /dev/sda1", telnet_kathrein, 120, "Formatowanie partycji")
                    komenda_telnet("rm -f /tmp/mkdosfs", telnet_kathrein, 0, "")
                Else
                    komenda_telnet("chmod 755 /tmp/mkfs.ext3", telnet_kathrein, 0, "")
                    komenda_telnet("/tmp/mkfs.ext3 /dev/sda1 -L UFS910 ", telnet_kathrein, 120, "Formatowanie partycji")
                    komenda_telnet("rm -f /tmp/mkfs.ext3", telnet_kathrein, 0, "")
                End If

                ' A second findfs run confirms that the new label is visible; a miss is only
                ' logged and the install continues.
                is_uploaded = upload_file_2_kathrein("ftp://" & adres_ip & "/%2ftmp/findfs", appPath & "\files\findfs", "root", "kathrein")
                If is_uploaded = False Then
                    write_log(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), True, True)
                    MsgBox(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
                    telnet_kathrein.logout()
                    Exit Sub

                End If


                komenda_telnet("chmod 755 /tmp/findfs", telnet_kathrein, 0, "")
                odpowiedz = komenda_telnet("/tmp/findfs LABEL=UFS910", telnet_kathrein, 0, "")
                If InStr(odpowiedz, "/dev/sda1") Then
                    write_log(LANG.translate("Partycja sformatowana poprawnie", False), True, True)
                Else
                    write_log(LANG.translate("Partycja po formatowaniu nie będzie prawdopodobnie widoczna przez SoftUSB2.", False), True, True)
                End If
                komenda_telnet("rm -f /tmp/findfs", telnet_kathrein, 0, "")


                ' sync flushes the new file system before it is mounted and written to.
                komenda_telnet("sync", telnet_kathrein, 0, "")
            End If

            'montujemy patycje sformatowana i instalujemy
            wyswietl_status(LANG.translate("Montowanie partycji...", False))
            ' softusb2.tar.gz goes to /tmp on the receiver and is unpacked onto the disk after it
            ' is mounted.
            is_uploaded = upload_file_2_kathrein("ftp://" & adres_ip & "/%2ftmp/softusb2.tar.gz", appPath & "\files\softusb2.tar.gz", "root", "kathrein")
            If is_uploaded = False Then
                write_log(LANG.translate("Nieudany uplad pliku softusb2.tar.gz. Kończę pracę...", False), True, True)
                MsgBox(LANG.translate("Nieudany uplad pliku softusb2.tar.gz. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
                telnet_kathrein.logout()
                Exit Sub


            End If

            ' The disk is mounted at /tmp/configurator with vfat or ext3 according to czyFAT; the
            ' cd into softusb2 must come before tar, because tar extracts into the current
            ' directory.
            komenda_telnet("mkdir /tmp/configurator", telnet_kathrein, 0, "")
            If czyFAT = True Then
                komenda_telnet("mount /dev/sda1 /tmp/configurator -t vfat", telnet_kathrein, 0, "")
            Else
                komenda_telnet("mount /dev/sda1 /tmp/configurator -t ext3", telnet_kathrein, 0, "")
            End If
            komenda_telnet("mkdir /tmp/configurator/softusb2", telnet_kathrein, 0, "")
            komenda_telnet("mkdir /tmp/configurator/images", telnet_kathrein, 0, "")
            komenda_telnet("mkdir /tmp/configurator/archives", telnet_kathrein, 0, "")
            komenda_telnet("cd /tmp/configurator/softusb2", telnet_kathrein, 0, "")

            wyswietl_status(LANG.translate("Instalacja SoftUSB2...", False))
            komenda_telnet("tar -xzf /tmp/softusb2.tar.gz", telnet_kathrein, 0, "")
            komenda_telnet("sync", telnet_kathrein, 0, "")
            wyswietl_status("Instalacja E2")
            write_log("Przygotowanie dysku i instalacja softusb2 zakończona. Uruchamim instalację E2", True, True)

            'sprawdzamy katalog images/E2_mod_WELVIZO i czy jest pusty jeśli nie sprawzamy i usuwamy tylko zawartości images/E2_mod.WELVIZO/*
            wyswietl_status("Instalacja E2")
            ' Any archive left by an earlier run is deleted before the new one is uploaded to the
            ' same path.
            komenda_telnet("rm -f /tmp/configurator/archives/E2_mod_WELVIZO.tar.gz", telnet_kathrein, 0, "")

            ' Only the EXT3 install unpacks into E2_mod_WELVIZO.image, so that directory must
            ' exist and be empty. The FAT install builds .part and .uImage files with mkimage
            ' instead.
            If czyFAT = False Then
                ' When ls does not list the image directory it is created; when it is listed, its
                ' contents are removed with rm -fr.
                odpowiedz = komenda_telnet("ls /tmp/configurator/images", telnet_kathrein, 0, "")
                If InStr(odpowiedz, "E2_mod_WELVIZO.image") < 1 Then
                    write_log("Brak katalogu E2_mod_WELVIZO.image, zakładam...", True, True)
                    komenda_telnet("mkdir /tmp/configurator/images/E2_mod_WELVIZO.image", telnet_kathrein, 0, "")
                Else
                    write_log("Katalog E2_mod_WELVIZO istnieje, kasuję jego zawartość...", True, True)
                    komenda_telnet("rm -fr /tmp/configurator/images/E2_mod_WELVIZO.image/*", telnet_kathrein, 0, "")
                End If

                ' Everything before the last line feed of the ls reply is kept and carriage
                ' returns are removed; any text left is taken as leftover files and stops the run.
                odpowiedz = komenda_telnet("ls /tmp/configurator/images/E2_mod_WELVIZO.image", telnet_kathrein, 0, "")
                odpowiedz = Mid(odpowiedz, 1, InStrRev(odpowiedz, vbLf) - 1)
                odpowiedz = Replace(odpowiedz, vbCr, "")
                If Len(odpowiedz) > 0 Then
                    translated_msgbox("Katalog E2_mod_WELVIZO.image nie został poprawnie wyczyszczony. Spróbuj go skasować ręcznie poprzez FTP i ponów próbę instalacji", MsgBoxStyle.Critical, tytul_aplikacji)
                    telnet_kathrein.logout()
                    Exit Sub
                End If
            End If

            'wgrywamy pliki
            wyswietl_status("Nagrywanie E2 mod WELVIZO")
            ' The local image chosen earlier is uploaded with progress display into archives on
            ' the mounted disk; both later branches read it from there.
            is_uploaded = upload_with_progress("ftp://" & adres_ip & "/%2ftmp/configurator/archives/E2_mod_WELVIZO.tar.gz", nazwa_image, "root", "kathrein")
            If is_uploaded = False Then
                write_log(LANG.translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), True, True)
                MsgBox(LANG.translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
                telnet_kathrein.logout()
                Exit Sub

            End If

            komenda_telnet("sync", telnet_kathrein, 0, "")
            If czyFAT = True Then
                wyswietl_status("Podaj wielkość pliku softusb2...")
                ' The size is passed in MB to mkimage; an empty answer or non-numeric text falls
                ' back to "256", so e.g. "300" is used as given and "abc" becomes 256.
                Dim rozmiar_img As String = InputBox("Podaj wielkość tworzonego image SoftUSB2 w MB:", tytul_aplikacji, 256)
                If rozmiar_img = "" Then rozmiar_img = "256"
                If Not IsNumeric(rozmiar_img) Then rozmiar_img = "256"
                wyswietl_status("Tworzenie image softusb2...")
                odpowiedz = komenda_telnet("cd /tmp/configurator/softusb2", telnet_kathrein, 0, "")
                ' Run from inside the softusb2 directory so that the ../archives and ../images
                ' paths resolve on the mounted disk; the wait of 300 covers building the image.
                odpowiedz = komenda_telnet("./softusb2.sh mkimage ../archives/E2_mod_WELVIZO.tar.gz ../images/E2_mod_WELVIZO " & rozmiar_img, telnet_kathrein, 300, "Tworzę image")
                ' The archive is deleted once mkimage has read it, which frees space on the disk.
                odpowiedz = komenda_telnet("rm -f /tmp/configurator/archives/E2_mod_WELVIZO.tar.gz", telnet_kathrein, 0, "")

                komenda_telnet("sync", telnet_kathrein, 0, "")
                wyswietl_status("Image softusb2 utworzone.")
                System.Threading.Thread.Sleep(1000)

                'sprawdzamy czy jest plik swap jezeli nie to robimy go komenda: ./softusb2.sh mkswap 80 (80 MBytes)
                wyswietl_status("Tworzenie pliku SWAP...")
                ' In the FAT install a 128 MB swap is always created, and swap.part is checked
                ' after the image files.
                odpowiedz = komenda_telnet("./softusb2.sh mkswap 128", telnet_kathrein, 300, "Tworzę SWAP")
                komenda_telnet("sync", telnet_kathrein, 0, "")
                System.Threading.Thread.Sleep(100)
                ' Both E2_mod_WELVIZO.part and E2_mod_WELVIZO.uImage must exist, or the run
                ' stops before the boot menu is set.
                odpowiedz = komenda_telnet("ls /tmp/configurator/images/E2_mod_WELVIZO.*", telnet_kathrein, 0, "")
                If InStr(odpowiedz, "part") < 1 Then
                    MsgBox("Tworzenie image softusb2 nieudane, brak pliku E2_mod_WELVIZO.part. Kończę..", MsgBoxStyle.Exclamation)
                    telnet_kathrein.logout()
                    Exit Sub
                End If
                If InStr(odpowiedz, "uImage") < 1 Then
                    MsgBox("Tworzenie image softusb2 nieudane, brak pliku E2_mod_WELVIZO.uImage. Kończę..", MsgBoxStyle.Exclamation)
                    telnet_kathrein.logout()
                    Exit Sub
                End If

                'sprawdzamy czy jest plik swap jezeli nie to robimy go komenda: ./softusb2.sh mkswap 80 (80 MBytes)
                odpowiedz = komenda_telnet("ls /tmp/configurator/softusb2/swap.*", telnet_kathrein, 0, "")
                If InStr(odpowiedz, "swap.part") < 1 Then
                    MsgBox("Tworzenie pliku swap nieudane, brak pliku swap.part. Kończę..", MsgBoxStyle.Exclamation)
                    telnet_kathrein.logout()
                    Exit Sub
                End If
            Else
                ' EXT3 needs no image file: the archive is extracted straight into the image
                ' directory that was emptied above, with a wait of 60.
                wyswietl_status("Rozpakowywanie E2")
                komenda_telnet("tar -xzf /tmp/configurator/archives/E2_mod_WELVIZO.tar.gz -C /tmp/configurator/images/E2_mod_WELVIZO.image/", telnet_kathrein, 60, LANG.translate("Rozpakowywanie E2 ", False))
                komenda_telnet("sync", telnet_kathrein, 0, "")
            End If


            'sprawdzam parametry sieci
            wyswietl_status(LANG.translate("Szukanie maski...", False))
            ' The mask is the text after the first "Mask:" in the ifconfig reply up to the next
            ' line feed, with carriage returns removed, so it comes from the first interface
            ' listed.
            odpowiedz = komenda_telnet("ifconfig", telnet_kathrein, 0, "")
            odpowiedz = Mid(odpowiedz, InStr(odpowiedz, "Mask:") + 5)
            odpowiedz = Mid(odpowiedz, 1, InStr(odpowiedz, vbLf) - 1)
            odpowiedz = Replace(odpowiedz, vbCr, "")
            adres_maski = odpowiedz
            write_log(LANG.translate("Znaleziona maska: ", False) & adres_maski, True, True)
            wyswietl_status(LANG.translate("Szukanie bramy...", False))
            ' The gateway is the first space-delimited word after "default" in the route table,
            ' with leading spaces trimmed first.
            odpowiedz = komenda_telnet("route", telnet_kathrein, 0, "")
            odpowiedz = Mid(odpowiedz, InStr(odpowiedz, "default") + 7)
            odpowiedz = LTrim(odpowiedz)
            odpowiedz = Mid(odpowiedz, 1, InStr(odpowiedz, " ") - 1)
            adres_bramy = odpowiedz
            write_log(LANG.translate("Znaleziona brama: ", False) & adres_bramy, True, True)
            write_log(LANG.translate("Sprawdzenie, czy brama odpowiada", True), True, True)
            ' Pinging the gateway once confirms it: the numeric address is read from between the
            ' first "(" and ")" of the PING line, which also turns a host name shown by route into
            ' numbers.
            odpowiedz = komenda_telnet("ping -c 1 " & adres_bramy & " | grep ""PING""", telnet_kathrein, 0, "")
            If InStr(odpowiedz, "PING") Then
                adres_bramy = Mid(odpowiedz, InStr(odpowiedz, "(") + 1)
                adres_bramy = Mid(adres_bramy, 1, InStr(adres_bramy, ")") - 1)
                write_log(LANG.translate("Potwierdzony adres bramy: ", False) & adres_bramy, True, True)
            Else
                ' Without a PING reply the user types the gateway, and every character except
                ' digits and dots is stripped before use.
                adres_bramy = InputBox(LANG.translate("Podaj adres bramy:", False), tytul_aplikacji)
                adres_bramy = System.Text.RegularExpressions.Regex.Replace(adres_bramy, "[^0-9.]", "")
                write_log(LANG.translate("Podany adres bramy: ", False) & adres_bramy, True, True)
            End If
            ' The gateway address also serves as the DNS server in the network settings below.
            Dim adres_dns_kathrein As String = adres_bramy

            'bootmenu
            wyswietl_status(LANG.translate("Aktywacja 2nd Uboota...", False))
            ' All following softusb2.sh calls use the relative ./ path, so the session must be in
            ' the softusb2 directory.
            komenda_telnet("cd /tmp/configurator/softusb2", telnet_kathrein, 0, "")

            odpowiedz = komenda_telnet("./softusb2.sh install 2nd" & t4_uboot, telnet_kathrein, 0, "")
            ' Network values go in the order address, mask, gateway, DNS.
            odpowiedz = komenda_telnet("./softusb2.sh set net " & adres_ip & " " & adres_maski & " " & adres_bramy & " " & adres_dns_kathrein, telnet_kathrein, 0, "")

            ' FAT always selects usb with the fat type; EXT3 uses typ_usb (usb or ide) with the
            ' ext type; both use the UFS910 label.
            If czyFAT = True Then
                odpowiedz = komenda_telnet("./softusb2.sh set device usb fat UFS910", telnet_kathrein, 0, "")
            Else
                odpowiedz = komenda_telnet("./softusb2.sh set device " & typ_usb & " ext UFS910", telnet_kathrein, 0, "")
            End If
            wyswietl_status(LANG.translate("Tworzenie BootMENU...", False))
            komenda_telnet("cd /tmp/configurator/softusb2", telnet_kathrein, 0, "")
            odpowiedz = komenda_telnet("./softusb2.sh set bootmenu 2 5", telnet_kathrein, 0, "")

            ' The flash software type chosen earlier goes to "set flash"; pvr202 additionally gets
            ' its own bootargs environment entry.
            odpowiedz = komenda_telnet("./softusb2.sh set flash " & typ_pvr, telnet_kathrein, 0, "")
            If typ_pvr = "pvr202" Then
                'wariant dla pod standardowy uboot i pvr202 i wyzej
                odpowiedz = komenda_telnet("./softusb2.sh set env bootargspvr202 'set bootargs $bootargs  mem=41m bigphysarea=2728 coprocessor_mem=2m@0x04000000,2m@0x04200000'", telnet_kathrein, 0, "")
            End If
            ' The menu label is wrapped in single quotes because it contains spaces, e.g. 'Flash
            ' WELVIZO 2,02'.
            odpowiedz = komenda_telnet("./softusb2.sh set image 1 '" & bootmenuitem1 & "' " & typ_pvr & " flash", telnet_kathrein, 0, "")
            ' Boot entry 2 gets the label "WELVIZO E2-" plus the version, or a generic label when
            ' the version is empty; FAT points to the mkimage output relative to softusb2 and EXT3
            ' points to the image directory on the UFS910 partition.
            If czyFAT = True Then
                If wersja_softu = "" Then
                    odpowiedz = komenda_telnet("./softusb2.sh set image 2 'WELVIZO Enigma2' e2 softusb '../images/E2_mod_WELVIZO'", telnet_kathrein, 0, "")
                Else
                    odpowiedz = komenda_telnet("./softusb2.sh set image 2 'WELVIZO E2-" & wersja_softu & "' e2 softusb '../images/E2_mod_WELVIZO'", telnet_kathrein, 0, "")
                End If
            Else
                If wersja_softu = "" Then
                    odpowiedz = komenda_telnet("./softusb2.sh set image 2 'WELVIZO Enigma2' e2 partdir '/images/E2_mod_WELVIZO.image' UFS910", telnet_kathrein, 0, "")
                Else
                    odpowiedz = komenda_telnet("./softusb2.sh set image 2 'WELVIZO E2-" & wersja_softu & "' e2 partdir '/images/E2_mod_WELVIZO.image' UFS910", telnet_kathrein, 0, "")
                End If
            End If

            odpowiedz = komenda_telnet("./softusb2.sh status", telnet_kathrein, 0, "")
            ' lastboot is set to 2, the number given to the E2 entry just defined.
            odpowiedz = komenda_telnet("./softusb2.sh set lastboot 2", telnet_kathrein, 0, "")
            komenda_telnet("sync", telnet_kathrein, 0, "")

            ' The session is closed before the final dialogs, so it is not held open while the
            ' user reads them.
            telnet_kathrein.logout()

            pytanie = LANG.translate("Instalacja Enigma2 mod WELVIZO na SoftUSB2 zakończona. Uruchom tuner, aby aktywować BootMENU", False) & vbCrLf
            pytanie &= vbNewLine & LANG.translate("W przypadku problemów z uruchomieniem tunera wyjmij pendrive. Tuner powinien uruchomić się normalnie.", False)
            pytanie &= vbNewLine & LANG.translate("Gdy BootMENU się nie aktywuje prawdopodobnie nie używasz standardowego U-boota.", False)
            pytanie &= vbNewLine & LANG.translate("Pamiętaj! Prosząc o pomoc zawsze załączaj plik 'akcje.log'", False)
            ' The version is added only where the translated text still contains "Enigma2"; a
            ' translation without that word is shown unchanged.
            If wersja_softu <> "" Then pytanie = Replace(pytanie, "Enigma2", "Enigma2 v." & wersja_softu)
            MsgBox(pytanie, MsgBoxStyle.OkOnly, tytul_aplikacji)

            'wyswietlamy info o adresie mac aby userzy nie zapomneli
            wyswietl_status(LANG.translate("Kończenie...", False))
            Dim mac_downloaded As String
            ' Worked example: with "... MAC: 00:1D:AA:BB:CC:DD" followed by CR in akcje_log, the
            ' text after "MAC:" up to the CR, trimmed, has spaces removed and colons turned to
            ' underscores, giving "00_1D_AA_BB_CC_DD". The 1d test then matches, so no warning is
            ' shown.
            mac_downloaded = Trim(Mid(akcje_log, InStr(akcje_log, "MAC:") + 4))
            mac_downloaded = Trim(Mid(mac_downloaded, 1, InStr(mac_downloaded, vbCr) - 1))
            mac_downloaded = Replace(mac_downloaded, " ", "")
            mac_downloaded = Replace(mac_downloaded, ":", "_")
            Dim zly_mac As Boolean = True
            ' The address is flagged unless it contains one of the two checked prefixes; the
            ' second test ignores letter case.
            If InStr(mac_downloaded, "0_50") <> 0 Then zly_mac = False
            If InStr(LCase(mac_downloaded), "0_1d") <> 0 Then zly_mac = False

            If zly_mac Then
                translated_msgbox("Prawdopodobnie masz źle ustawiony adres MAC!" & vbCrLf & "Więcej info znajdziesz w logu.", MsgBoxStyle.Exclamation, tytul_aplikacji)
                write_log(LANG.translate("Prawdopodobnie masz źle ustawiony adres MAC!Twój adres to: ", False) & mac_downloaded, True, True)
                write_log(LANG.translate("Odczytaj poprawny adres ze złącza SCART wewnątrz obudowy. Przy chwili cierpliwości można to zrobić bez rozkręcania tunera", False), True, True)
                write_log(LANG.translate("A następnie użyj skryptu korekcja_mac-a.sh", False), True, True)
            End If
            ' The EXT3 marker is written after FAT installs too, and the update handler writes it
            ' as well.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "EXT3", "EXT3")
            TextBoxstatus.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Repaints the form whenever it regains focus.
    ''' </summary>
    Private Sub SCmini_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Order matters here: appPath must be known before the ini and translation files are read, and
    ''' the translations must be loaded before fill_dropdownmenu and any LANG.translate call, or
    ''' every label would stay untranslated.
    ''' </summary>
    Private Sub SCmini_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.Text = tytul_aplikacji
        ' GetFullPath leaves a Windows path as it is; under Mono, where Mid leaves the folder relative
        ' to "/", it makes it absolute, as File.Exists there needs for the "\scmini.ini"-style paths.
        appPath = System.IO.Path.GetFullPath(Mid(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase), 7))
        If System.IO.File.Exists(appPath & "\scmini.ini") Then
            Dim fileReader As System.IO.StreamReader
            fileReader = New System.IO.StreamReader(appPath & "\scmini.ini")
            Try
                language = Mid(fileReader.ReadLine(), 1, 2)
                tmptekst = fileReader.ReadLine()
                fileReader.Close()
            Catch x As Exception

            End Try
        End If

        Dim fileTranslations As System.IO.StreamReader
        ' The whole translations file is handed to LANG as one string; without the file, LANG gets
        ' nothing from here.
        If System.IO.File.Exists(appPath & "\scmini.translations") Then
            fileTranslations = New System.IO.StreamReader(appPath & "\scmini.translations")
            Try
                LANG.translations_file = fileTranslations.ReadToEnd()
                fileTranslations.Close()
            Catch x As Exception
            End Try
        End If
        LANG.fill_dropdownmenu()

        buttoninstalacja.Text = LANG.translate(buttoninstalacja.Text, False)
        Buttonexit.Text = LANG.translate(Buttonexit.Text, False)
        ' The saved language is put into the box, which stays hidden until a handler shows it.
        ComboBoxlanguage.SelectedText = language
        ComboBoxlanguage.Visible = False

        ' The title is translated only after the translations are loaded; every later message box
        ' uses this translated title.
        tytul_aplikacji = LANG.translate(tytul_aplikacji, False)

        write_log("===============================================", False, False)
        write_log("====Uruchomienie mini instalatora SoftUSB2 v. " & wersja_instalatora, True, False)
        write_log("===============================================", True, False)
        write_log(LANG.translate("Wszelkie problemy prosimy zgłaszać na forum http://forum.example", False), True, False)
        write_log(LANG.translate("Do zgłoszenia prosimy dołączyć ten plik (akcje.log)", False), True, False)
        write_log("===============================================" & vbCrLf, True, False)
        ' On the first run the SCmini key is created and the version stored; later runs overwrite
        ' the version. Both branches of the EXT3 test enable the update and advanced buttons.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "Wersja", Nothing) Is Nothing Then
            'nie ma poprzedniej wersji...
            My.Computer.Registry.CurrentUser.CreateSubKey("SCmini")
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "Wersja", wersja_instalatora)
        Else
            'jest wcześniejsza wersja...
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "Wersja", wersja_instalatora)
            If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "EXT3", Nothing) Is Nothing Then
                'nie ma partycji EXT3
                Button_update.Enabled = True
                Button_advanced.Enabled = True
            Else
                Button_update.Enabled = True
                Button_advanced.Enabled = True
            End If
        End If

    End Sub


    Private Sub Buttonexit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Buttonexit.Click
        Me.Close()
    End Sub

    Private Sub ComboBoxlanguage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxlanguage.SelectedIndexChanged
        ' The new language is saved only if scmini.ini already exists, written as language then
        ' wersja_softu to match the two lines Load reads; the form then closes, so the choice
        ' takes effect on the next start.
        language = ComboBoxlanguage.SelectedItem

        If System.IO.File.Exists(appPath & "\scmini.ini") Then
            Dim fileWriter As System.IO.StreamWriter
            fileWriter = New System.IO.StreamWriter(appPath & "\scmini.ini")
            Try
                fileWriter.WriteLine(language)
                fileWriter.WriteLine(wersja_softu)
                fileWriter.Close()
            Catch x As Exception
            End Try
        End If
        MsgBox(LANG.translate("Aby zapamiętać zmiany, uruchom ponownie aplikację!", False), MsgBoxStyle.Exclamation)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Update path: EXT3 disks are handed to only_update_e2 at once, and FAT disks go through the
    ''' same steps as the install from address input on, but reuse the UFS910 partition instead of
    ''' formatting.
    ''' </summary>
    Private Sub update_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_update.Click
        If Radio_ipbox.Checked = True Then
            IPBOX.ipbox_update()
            Exit Sub
        End If

        translated_msgbox("Jeśli masz uruchomioną E2, uruchom soft we flash i naciśnij OK (UWAGA: pendrive ma być cały czas podłączony)", MsgBoxStyle.OkOnly, tytul_aplikacji)
        translated_msgbox("Przełącz tuner w tryb czuwania i naciśnij OK", MsgBoxStyle.OkOnly, tytul_aplikacji)


        Dim ustawienia_odp As MsgBoxResult
        Dim nazwa_image, podaj_ip As String
        Dim czyFAT As Boolean = False
        ustawienia_odp = MsgBox("Pen sformatowany na EXT3?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
        If ustawienia_odp = MsgBoxResult.No Then
            ustawienia_odp = MsgBox("Pen sformatowany na FAT?", MsgBoxStyle.Question + MsgBoxStyle.YesNo, tytul_aplikacji)
            If ustawienia_odp = MsgBoxResult.No Then
                write_log(LANG.translate("Wyjście z aplikacji na życzenie użytkownika", False), True, True)
                Exit Sub
            Else
                write_log("Wybrano aktualizację dla FAT", True, True)
                czyFAT = True
            End If
        Else
            write_log("Wybrano aktualizację dla EXT3", True, True)
        End If

        ' Everything below runs only for FAT, because the EXT3 branch always exits after
        ' only_update_e2.
        If czyFAT = False Then

            nazwa_image = image_2_upload()
            If LCase(nazwa_image) = "false" Then Exit Sub
            only_update_e2(nazwa_image, "E2_mod_WELVIZO.image", True)
            Exit Sub

        End If


        'okno powitalne
        Dim pytanie As String = ""

        pytanie = LANG.translate("UWAGA: W przypadku wystąpienia jakichkolwiek problemów z wykorzystaniem programu, prosimy postępować zgodnie z opisem w pliku akcje.log", False)
        pytanie &= vbNewLine & vbNewLine & LANG.translate("Kluczowym dla poprawności działania programu, jest wykonywanie WSZYSTKICH opisanych kroków, nawet, jeśli wydają się niepotrzebne.", False)
        MsgBox(pytanie, MsgBoxStyle.Exclamation, tytul_aplikacji)

        'wybór pliku image
        nazwa_image = image_2_upload()
        If LCase(nazwa_image) = "false" Then Exit Sub
        write_log(LANG.translate("Wybrano update: ", False) & nazwa_image, True, True)

        ' Same version extraction as in the install: the first four-character window that
        ' IsNumeric accepts, otherwise typed input with single quotes removed.
        Dim j As Integer
        wersja_softu = Mid(nazwa_image, InStrRev(nazwa_image, "\") + 1)
        For j = 1 To Len(wersja_softu) - 3
            If IsNumeric(Mid(wersja_softu, j, 4)) Then
                wersja_softu = Mid(wersja_softu, j, 4)
                Exit For
            End If
        Next
        If Not IsNumeric(wersja_softu) Then
            wersja_softu = InputBox("Podaj wersję E2:", tytul_aplikacji)
            wersja_softu = Replace(wersja_softu, "'", "")
        End If


        ' Same address loop as in the install: dalej probes, bad_ip asks again with an empty
        ' default, and the loopback result stops the update.
        If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing) Is Nothing Then
            adres_ip = ""
        Else
            adres_ip = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing)
        End If
        podaj_ip = LANG.translate("Podaj adres IP tunera:", False)
        adres_ip = answer(podaj_ip, "Konfiguracja PKToolbox", adres_ip, "\b(?:\d{1,3}\.){3}\d{1,3}\b")
        GoTo dalej
bad_ip:
        adres_ip = answer(podaj_ip, "Konfiguracja PKToolbox", "", "\b(?:\d{1,3}\.){3}\d{1,3}\b")
        podaj_ip = LANG.translate("Podano błędny adres IP. Spróbuj jeszcze raz, lub zostaw puste pole, aby wyjść z programu:", False) & vbCrLf
        If adres_ip = "127.0.0.1" Then
            write_log(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
            Exit Sub
        End If
dalej:
        If Not is_Kathrein_alive(adres_ip) Then GoTo bad_ip
        write_log(LANG.translate("Sprawdzanie podanego adresu IP: ", False) & adres_ip, True, True)
        If Not is_Kathrein_alive(adres_ip) Then
            write_log(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
            Exit Sub
        Else
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "IP", adres_ip) 'zapisanie wpisanego ip
        End If

        MsgBox(LANG.translate("Odłącz wszystkie urządzenia podłączone do portów USB i naciśnij OK", False), MsgBoxStyle.OkOnly, tytul_aplikacji)
        MsgBox(LANG.translate("Uruchom tuner, a następnie ponownie przełącz go w tryb czuwania i naciśnij OK", False), MsgBoxStyle.OkOnly, tytul_aplikacji)

        If Not is_Kathrein_alive(adres_ip) Then
            write_log(LANG.translate("Tuner nie odpowiada na zapytania. Sprawdź, czy w trybie uśpienia widać zegarek na wyświetlaczu. Przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Tuner nie odpowiada na zapytania. Sprawdź, czy w trybie uśpienia widać zegarek na wyświetlaczu. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
            Exit Sub
        End If

        TextBoxstatus.Visible = True
        Me.Refresh()
        wyswietl_status(LANG.translate("Logowanie do tunera...", False))

        'laczymy sie do tunera
        Dim telnet_kathrein As New MinimalisticTelnet.TelnetConnection(adres_ip, 23)
        Dim logged_in As String
        logged_in = telnet_kathrein.Login("root", "kathrein", 350)

        write_log(LANG.translate("Status podłączenia: ", False) & logged_in, True, True)

        ' Same process handling as in the install: webepg.sh and lua are killed, and a running
        ' ./pvrmain only warns.
        Dim odpowiedz As String = komenda_telnet("ps", telnet_kathrein, 0, "")
        If InStr(odpowiedz, "webepg") Then
            komenda_telnet("killall webepg.sh", telnet_kathrein, 0, "")
            komenda_telnet("killall lua", telnet_kathrein, 0, "")
        End If

        If InStr(odpowiedz, "./pvrmain") Then
            write_log(LANG.translate("Tuner jest uruchomiony!!!", False), True, True)
            MsgBox(LANG.translate("Tuner jest uruchomiony. Może to zakłócić działanie programu", False), MsgBoxStyle.Exclamation, tytul_aplikacji)
        Else
            write_log(LANG.translate("Tuner jest w trybie standby.", False), True, True)
        End If

        'Sprawdzamy czy jest partycja EXT3
        Dim partycja As String
        ' If this upload fails the session is closed and the Else below is skipped, so the update
        ' does nothing further.
        Dim is_uploaded As Boolean = upload_file_2_kathrein("ftp://" & adres_ip & "/%2ftmp/findfs", appPath & "\files\findfs", "root", "kathrein")
        If is_uploaded = False Then
            write_log(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), True, True)
            MsgBox(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
            telnet_kathrein.logout()
        Else
            komenda_telnet("chmod 755 /tmp/findfs", telnet_kathrein, 0, "")

            odpowiedz = komenda_telnet("/tmp/findfs LABEL=UFS910", telnet_kathrein, 0, "")

            ' Unlike the install, a UFS910 label on any /dev/sd device is accepted. Example:
            ' "/dev/sdb1" followed by CR and LF is cut at the LF, cleaned of CR and LF and trimmed
            ' to "/dev/sdb1", which is then mounted.
            If InStr(odpowiedz, "/dev/sd") Then
                partycja = Mid(odpowiedz, InStr(odpowiedz, "/dev/sd"))
                partycja = Mid(partycja, 1, InStr(partycja, vbLf) - 1)
                partycja = Replace(partycja, vbCr, "")
                partycja = Replace(partycja, vbLf, "")
                partycja = Trim(partycja)
                write_log(LANG.translate("Partycja UFS910 znaleziona na urządzeniu ", False) & partycja, True, True)
            Else
                write_log(LANG.translate("Partycja UFS910 nie znaleziona. Kończę pracę...", False), True, True)
                MsgBox(LANG.translate("Partycja z SoftUSB2 nie znaleziona. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
                telnet_kathrein.logout()
                Exit Sub
            End If
            komenda_telnet("rm -f /tmp/findfs", telnet_kathrein, 0, "")

            'montujemy partycje EXT3
            wyswietl_status(LANG.translate("Montowanie partycji...", False))
            komenda_telnet("mkdir /tmp/configurator", telnet_kathrein, 0, "")
            ' Only the FAT case reaches this point, so the vfat mount is the one that runs.
            If czyFAT = True Then
                komenda_telnet("mount " & partycja & " /tmp/configurator -t vfat", telnet_kathrein, 0, "")
            Else
                komenda_telnet("mount " & partycja & " /tmp/configurator -t ext3", telnet_kathrein, 0, "")
            End If

            ' An "images" entry in the mount point shows that a disk prepared by the install is
            ' mounted; without it the update stops before deleting anything.
            odpowiedz = komenda_telnet("ls /tmp/configurator", telnet_kathrein, 0, "")

            If InStr(odpowiedz, "images") < 1 Then
                translated_msgbox("Błąd montowania urządzenia. Kończę pracę...", MsgBoxStyle.Exclamation, tytul_aplikacji)
                telnet_kathrein.logout()
                Exit Sub
            End If

            wyswietl_status("Instalacja E2")

            komenda_telnet("rm -f /tmp/configurator/archives/E2_mod_WELVIZO.tar.gz", telnet_kathrein, 0, "")
            ' Old E2_mod_WELVIZO.* image files are removed so mkimage writes fresh ones and the
            ' later ls check cannot see stale files.
            komenda_telnet("rm -f /tmp/configurator/images/E2_mod_WELVIZO.*", telnet_kathrein, 0, "")

            wyswietl_status("Nagrywanie E2 mod WELVIZO")

            is_uploaded = upload_with_progress("ftp://" & adres_ip & "/%2ftmp/configurator/archives/E2_mod_WELVIZO.tar.gz", nazwa_image, "root", "kathrein")

            If is_uploaded = False Then
                write_log(LANG.translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), True, True)
                MsgBox(LANG.translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), MsgBoxStyle.Critical, tytul_aplikacji)
                telnet_kathrein.logout()
                Exit Sub
            End If

            komenda_telnet("sync", telnet_kathrein, 0, "")
            wyswietl_status("Podaj wielkość pliku softusb2...")
            ' As in the install, an empty or non-numeric size becomes "256" MB.
            Dim rozmiar_img As String = InputBox("Podaj wielkość tworzonego image SoftUSB2 w MB:", tytul_aplikacji, 256)
            If rozmiar_img = "" Then rozmiar_img = "256"
            If Not IsNumeric(rozmiar_img) Then rozmiar_img = "256"

            wyswietl_status("Tworzenie image softusb2...")

            odpowiedz = komenda_telnet("cd /tmp/configurator/softusb2", telnet_kathrein, 0, "")
            ' Run from the softusb2 directory so the relative ../archives and ../images paths
            ' resolve; the wait of 300 covers the image build.
            odpowiedz = komenda_telnet("./softusb2.sh mkimage ../archives/E2_mod_WELVIZO.tar.gz ../images/E2_mod_WELVIZO " & rozmiar_img, telnet_kathrein, 300, "Tworzę image")

            odpowiedz = komenda_telnet("rm -f /tmp/configurator/archives/E2_mod_WELVIZO.tar.gz", telnet_kathrein, 0, "")

            komenda_telnet("sync", telnet_kathrein, 0, "")
            wyswietl_status("Image softusb2 utworzone.")
            System.Threading.Thread.Sleep(1000)

            ' Both the .part and the .uImage file must be listed, or the update stops before the
            ' boot entry is changed.
            odpowiedz = komenda_telnet("ls /tmp/configurator/images/E2_mod_WELVIZO.*", telnet_kathrein, 0, "")
            If InStr(odpowiedz, "part") < 1 Then
                MsgBox("Tworzenie image softusb2 nieudane, brak pliku E2_mod_WELVIZO.part. Kończę..", MsgBoxStyle.Exclamation)
                telnet_kathrein.logout()
                Exit Sub
            End If
            If InStr(odpowiedz, "uImage") < 1 Then
                MsgBox("Tworzenie image softusb2 nieudane, brak pliku E2_mod_WELVIZO.uImage. Kończę..", MsgBoxStyle.Exclamation)
                telnet_kathrein.logout()
                Exit Sub
            End If
            'sprawdzamy czy jest plik swap jezeli nie to robimy go komenda: ./softusb2.sh mkswap 80 (80 MBytes)
            odpowiedz = komenda_telnet("ls /tmp/configurator/softusb2/swap.*", telnet_kathrein, 0, "")

            ' Unlike the install, swap is created only when swap.part is missing, and it is then
            ' checked once more.
            If InStr(odpowiedz, "swap.part") < 1 Then
                wyswietl_status("Tworzenie pliku SWAP...")
                odpowiedz = komenda_telnet("./softusb2.sh mkswap 128", telnet_kathrein, 300, "Tworzę SWAP")
                komenda_telnet("sync", telnet_kathrein, 0, "")
                System.Threading.Thread.Sleep(100)
                odpowiedz = komenda_telnet("ls /tmp/configurator/softusb2/swap.*", telnet_kathrein, 0, "")
                If InStr(odpowiedz, "swap.part") < 1 Then
                    MsgBox("Tworzenie pliku swap nieudane, brak pliku swap.part. Kończę..", MsgBoxStyle.Exclamation)
                    telnet_kathrein.logout()
                    Exit Sub
                End If
            End If

            ' Only boot entry 2 and lastboot are rewritten; network, device, flash type and boot
            ' menu settings from the earlier install stay as they were.
            If wersja_softu = "" Then
                odpowiedz = komenda_telnet("./softusb2.sh set image 2 'WELVIZO Enigma2' e2 softusb '../images/E2_mod_WELVIZO'", telnet_kathrein, 0, "")
            Else
                odpowiedz = komenda_telnet("./softusb2.sh set image 2 'WELVIZO E2-" & wersja_softu & "' e2 softusb '../images/E2_mod_WELVIZO'", telnet_kathrein, 0, "")
            End If
            odpowiedz = komenda_telnet("./softusb2.sh set lastboot 2", telnet_kathrein, 0, "")
            komenda_telnet("sync", telnet_kathrein, 0, "")

            telnet_kathrein.logout()

            pytanie = LANG.translate("Update Enigma2 mod WELVIZO na SoftUSB2 zakończony. Możesz przeładować tuner", False)
            If wersja_softu <> "" Then pytanie = Replace(pytanie, "Enigma2", "Enigma2 v." & wersja_softu)
            MsgBox(pytanie, MsgBoxStyle.OkOnly, tytul_aplikacji)

            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "EXT3", "EXT3")

            TextBoxstatus.Visible = False
        End If

    End Sub


    ''' <summary>
    ''' The receiver radios are hidden while the modal advanced dialog is open; afterwards only two
    ''' of them are shown again, and the IPBOX radio stays hidden.
    ''' </summary>
    Private Sub Button_advanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_advanced.Click
        Radio_ipbox.Visible = False
        Radio_kathrein.Visible = False
        Radio_Octan.Visible = False
        adv_form.ShowDialog()
        Radio_kathrein.Visible = True
        Radio_Octan.Visible = True
    End Sub


    ''' <summary>
    ''' Selecting the IPBOX radio disables update and advanced, so that receiver is reached only
    ''' through the install button.
    ''' </summary>
    Private Sub Radio_ipbox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Radio_ipbox.CheckedChanged
        Button_update.Enabled = False
        Button_advanced.Enabled = False
    End Sub

    ''' <summary>
    ''' Selecting this radio restores the install label and re-enables update and advanced.
    ''' </summary>
    Private Sub Radio_kathrein_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Radio_kathrein.CheckedChanged
        buttoninstalacja.Text = "Instalacja SoftUSB2 i E2"
        Button_update.Enabled = True
        Button_advanced.Enabled = True
    End Sub


    ''' <summary>
    ''' Shows the status box if it is hidden, translates the text with the append flag, repaints and
    ''' pumps pending window messages so the text appears while the long telnet work blocks the UI
    ''' thread, then logs the translated text.
    ''' </summary>
    Public Sub wyswietl_status(ByVal tekst As String, Optional ByVal append As Boolean = True)
        If TextBoxstatus.Visible = False Then TextBoxstatus.Visible = True
        tekst = LANG.translate(tekst, append)
        TextBoxstatus.Text = tekst
        Me.Refresh()
        Application.DoEvents()
        write_log("Displayed status: " & tekst, True, False)
    End Sub


    ''' <summary>
    ''' Selecting the OCTAN radio relabels the install button and disables update and advanced,
    ''' leaving install as the only action for it.
    ''' </summary>
    Private Sub RadioOctan_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Radio_Octan.CheckedChanged
        buttoninstalacja.Text = "Instalacja E2"
        Button_update.Enabled = False
        Button_advanced.Enabled = False
    End Sub
End Class
