''' <summary>
''' Installs a system image onto a USB stick plugged into a receiver by driving the receiver over
''' telnet and FTP. box_install first walks the user through dialog prompts. It then checks and
''' stores the receiver's IP address and logs in as root on port 23. Next it finds whether the stick
''' is sdb or sda, unmounts it and uploads two helper binaries. After that it repartitions the stick
''' through utworz_partycje_OCTAN, formats and mounts both partitions, and uploads and unpacks the
''' image archive. The module-level pendrive field carries the device between the steps: box_install
''' sets the bare name, adds "/dev/" before partitioning, and utworz_partycje_OCTAN relies on that
''' prefix. box_update only shows its prompts and asks for an image.
''' </summary>
Module OCTAN

    Private typ_boxa As String = ""
    ''' <summary>
    ''' User name passed to the telnet Login call; the FTP uploads pass the literal "root" instead
    ''' of this field.
    ''' </summary>
    Dim root As String = "root"
    ''' <summary>
    ''' Empty password used for the telnet login and every FTP upload, which is the "no password"
    ''' setup the opening dialog asks the user for.
    ''' </summary>
    Dim password As String = ""
    Dim bramka As String = ""
    Dim maska As String = "255.255.255.0"
    ''' <summary>
    ''' Initialised from bramka's value when the module is initialised, so it holds ""; a later
    ''' assignment to bramka does not change it.
    ''' </summary>
    Dim serwer As String = bramka
    ''' <summary>
    ''' Holds a bare device name such as "sdb" until box_install prefixes it with "/dev/". Being a
    ''' module field, it keeps its value between calls and is reassigned only when sdb or sda is
    ''' found.
    ''' </summary>
    Dim pendrive As String = "sda"

    ''' <summary>
    ''' Asks the user to leave the second boot entry and put the receiver in standby, then asks for
    ''' an image. It returns after that choice and takes no further step.
    ''' </summary>
    Public Function box_update()
        MsgBox("update")
        translated_msgbox("Jeśli masz uruchomioną E2 z pozycji 2 bootmenu, przełącz się na inny soft (np. we flash) i naciśnij OK (UWAGA: pendrive ma być cały czas podłączony)", MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        translated_msgbox("Przełącz tuner w tryb czuwania i naciśnij OK", MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        '*************************************************************************
        Dim nazwa_image As String = image_2_upload()
        ' image_2_upload signals a cancelled choice with the text "false"; LCase makes the test
        ' match "False" or "FALSE" too.
        If LCase(nazwa_image) = "false" Then
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Full install sequence. Every exit after the telnet login calls logout first, while the exits
    ''' before the login just return. A cancel or a failed step ends the function without a return
    ''' value.
    ''' </summary>
    Public Function box_install()
        write_log(LANG.translate("Wybrano instalację dla Ocatgon-a", False), True, True)
        Dim odp As MsgBoxResult
        Dim upload As Boolean

        '****************************************************
        Dim Komunikat As String
        Komunikat = LANG.translate("Ten instalator pomoże Ci zainstalować E2 w tunerze Octagon.", False)

        Komunikat = Komunikat & vbNewLine & LANG.translate("Do poprawnego działania muszą być spełnione następujące (standardowe) wymagania:", False)
        Komunikat = Komunikat & vbNewLine & LANG.translate("- nazwa użytkownika (login) musi być root,", False)
        Komunikat = Komunikat & vbNewLine & LANG.translate("- brak hasła.", False)
        Komunikat = Komunikat & vbNewLine & LANG.translate("- zainstalowany loader WELVIZO!!!", False)
        Komunikat = Komunikat & vbNewLine
        ' The extra vbNewLine on the previous line plus these two leave blank lines before the
        ' question.
        Komunikat = Komunikat & vbNewLine & vbNewLine & LANG.translate("Czy chcesz kontynuować?", False)

        odp = _
        MsgBox(Komunikat, MsgBoxStyle.YesNo + MsgBoxStyle.Question, SCmini.tytul_aplikacji)

        ' With a YesNo box, any answer other than No carries on.
        If odp = MsgBoxResult.No Then
            write_log(LANG.translate("Wyjście z aplikacji na życzenie użytkownika", False), True, True)
            Exit Function
        End If

        Komunikat = LANG.translate("UWAGA: W przypadku wystąpienia jakichkolwiek problemów z wykorzystaniem programu, prosimy postępować zgodnie z opisem w pliku akcje.log", False)
        Komunikat = Komunikat & vbNewLine & vbNewLine & LANG.translate("Kluczowym dla poprawności działania programu, jest wykonywanie WSZYSTKICH opisanych kroków, nawet, jeśli wydają się niepotrzebne.", False)
        MsgBox(Komunikat, MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)

        '*************************************************************************
        odp = translated_msgbox("Jeśli masz aktualnie podłączony pendrive, wyjmij go i naciśnij OK.", MsgBoxStyle.Question, SCmini.tytul_aplikacji)
        odp = translated_msgbox("Wyłącz tuner i naciśnij OK.", MsgBoxStyle.Question, SCmini.tytul_aplikacji)
        odp = translated_msgbox("Uruchom tuner na sofcie z flasha i naciśnij OK.", MsgBoxStyle.Question, SCmini.tytul_aplikacji)
        odp = translated_msgbox("Przejdź w tryb standby i naciśnij OK.", MsgBoxStyle.Question, SCmini.tytul_aplikacji)
        odp = translated_msgbox("Podłącz pendrive i naciśnij OK.", MsgBoxStyle.Question, SCmini.tytul_aplikacji)
        '*************************************************************************

        '*************************************************************************
        Dim nazwa_image As String = image_2_upload()
        If LCase(nazwa_image) = "false" Then
            Exit Function
        End If
        write_log(LANG.translate("Wybrano instalację: ", False) & nazwa_image, True, True)
        '*************************************************************************

        Dim pyt_IP = LANG.translate("Podaj adres IP tunera:", False)
        ' Jumps past the prompt, so whatever SCmini.adres_ip already holds is tested first; the
        ' user is asked only if that check fails.
        GoTo Sprawdz_IP

Podaj_ponownie_IP:
        SCmini.adres_ip = answer(pyt_IP, "Konfiguracja PKToolbox", "", "\b(?:\d{1,3}\.){3}\d{1,3}\b")
        ' From the second prompt on, the question changes to the retry wording that tells the user
        ' an empty field exits.
        pyt_IP = LANG.translate("Podano błędny adres IP. Spróbuj jeszcze raz, lub zostaw puste pole, aby wyjść z programu:", False) & vbNewLine
        '***************************************************
        If SCmini.adres_ip = "127.0.0.1" Then
            write_log(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Exit Function
        End If
        '***************************************************
Sprawdz_IP:
        ' Loop: a failed check returns to the prompt, so the loop ends only when the address
        ' answers or the user gives up via 127.0.0.1.
        If is_Kathrein_alive(SCmini.adres_ip) = False Then GoTo Podaj_ponownie_IP
        '*************************************************************************
        write_log(LANG.translate("Sprawdzanie podanego adresu IP: ", False) & SCmini.adres_ip, True, True)
        '*************************************************************************

        If is_Kathrein_alive(SCmini.adres_ip) = False Then
            write_log(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Exit Function
        Else
            write_log("Tuner odpowiada na ping", True, True)
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "IP", SCmini.adres_ip)
        End If

        ' A third check, whose message points at the standby clock display.
        If is_Kathrein_alive(SCmini.adres_ip) = False Then
            write_log(LANG.translate("Tuner nie odpowiada na zapytania. Sprawdź, czy w trybie uśpienia widac zegarek na wyświetlaczu. Przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Tuner nie odpowiada na zapytania. Sprawdź, czy w trybie uśpienia widac zegarek na wyświetlaczu. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Exit Function
        End If

        SCmini.wyswietl_status(LANG.translate("Czekaj...", False), True)
        ' Blocks the calling thread for 5 seconds before the status box is shown.
        System.Threading.Thread.Sleep(5000)

        SCmini.TextBoxstatus.Visible = True
        SCmini.Refresh()

        SCmini.wyswietl_status(LANG.translate("Logowanie do tunera...", False), True)
        Dim octantClient As New MinimalisticTelnet.TelnetConnection(SCmini.adres_ip, 23)
        ' The Login result is only written to the log; the install continues whatever it contains.
        Dim login = octantClient.Login(root, password, 350)
        '*************************************************************************
        write_log(LANG.translate("Status podłączenia: ", False) & login, True, True)
        '*************************************************************************

        Dim wynik As String = ""
        wynik = komenda_telnet("ps", octantClient, 0, "")

        ' InStr returns a position, so any nonzero value counts as True. A running "STVID" process
        ' is read as the receiver not being in standby, but this only warns and continues.
        If InStr(wynik, "STVID") Then
            MsgBox(LANG.translate("Prawdopodobnie tuner nie jest w trybie standby. Może to zakłócić pracę programu.", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)

            write_log(LANG.translate("tuner jest prawdopodobnie uruchomiony", False), True, True)
        Else
            write_log(LANG.translate("tuner jest prawdopodobnie w standby", False), True, True)
        End If
        '*************************************************************************************************************
        ' SZUKANIE URZĄDZENIA /dev/sd* POD KTÓRYM JEST PENDRIVE
        '*************************************************************************************************************
        SCmini.wyswietl_status(LANG.translate("Szukanie urządzenia...", False), True)

        '******Best case scenario, pendrive na /dev/sdb
        wynik = komenda_telnet("cat /proc/partitions | grep sd", octantClient, 0, "")

        If InStr(wynik, "sdb") Then
            write_log(LANG.translate("Znaleziono urządzenie /dev/sdb", False), True, True)
            pendrive = "sdb"

        Else
            write_log(LANG.translate("Nie znaleziono urządzenia /dev/sdb, pen musi być na sda, sprawdzam...", False), True, True)
            If InStr(wynik, "sda") Then
                write_log(LANG.translate("Znaleziono urządzenie /dev/sda", False), True, True)
                pendrive = "sda"
            Else
                ' When neither name appears, pendrive keeps its earlier value and the check below
                ' decides whether to stop.
                write_log(LANG.translate("Nie znaleziono urządzenia /dev/sda", False), True, True)
            End If

        End If

        '**************************************************************************************************************
        ' SPRAWDŹ CZY JEST ODPOWIEDNIA KONFIGURACJA
        '**************************************************************************************************************
        SCmini.wyswietl_status(LANG.translate("Sprawdzanie konfiguracji...", False), True)

        wynik = komenda_telnet("cat /proc/partitions", octantClient, 0, "")

        ' /proc/partitions lists names without "/dev/", so this test uses the bare name, before
        ' the prefix is added.
        If InStr(wynik, pendrive) Then
            write_log(LANG.translate("Znaleziono urządzenie /dev/", False) & pendrive, True, True)
        Else
            write_log(LANG.translate("Nie znaleziono urządzenia /dev/", False) & pendrive & LANG.translate(", kończę pracę...", False), True, True)
            MsgBox(LANG.translate("Nie znaleziono urządzenia /dev/", False) & pendrive & LANG.translate(". Prawdopodobnie nie postąpiłeś zgodnie z instrukcjami. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            octantClient.logout()
            Exit Function
        End If
        ' From here pendrive is a full path, and partitions are addressed by appending a digit,
        ' e.g. "/dev/sdb1".
        pendrive = "/dev/" + pendrive
        '**************************************************************************
        ' ODMONTOWANIE PENDRIVE
        '**************************************************************************
        SCmini.wyswietl_status(LANG.translate("Sprawdzanie czy pen jest zamontowany...", False), True)
        ' grep keeps only mount lines for /dev/sd devices, which the loop below then parses.
        wynik = komenda_telnet(" mount | grep ""/dev/sd""", octantClient, 0, "")
        If InStr(wynik, pendrive) Then
            ' The "X" is literal text in the status message.
            SCmini.wyswietl_status(LANG.translate("Odmontowywanie " & pendrive & "X...", False), True)
            write_log(LANG.translate("Odmontowywanie " & pendrive & "X...", False), True, True)
            Dim jaki As String = ""
            ' Each mount line reads "<device> on <mountpoint> type ...". A pass starts at the
            ' stick's next line, cuts the text before "type" and keeps what follows "on " as the
            ' mount point. It then force-unmounts that point and drops the text up to "type" to
            ' reach the next line.
            Do While InStr(wynik, pendrive)
                wynik = Mid(wynik, InStr(wynik, pendrive))
                jaki = Mid(wynik, 1, (InStr(wynik, "type") - 2))
                jaki = Mid(jaki, (InStr(wynik, "on") + 3))
                komenda_telnet(" umount -f " & jaki, octantClient, 0, "")
                wynik = Mid(wynik, (InStr(wynik, "type") + 1))
            Loop
        End If

        ' Re-runs mount to confirm the unmounts took effect; any remaining mount of the stick
        ' stops the install.
        wynik = komenda_telnet(" mount | grep ""/dev/sd""", octantClient, 0, "")
        If InStr(wynik, pendrive) Then
            write_log(LANG.translate("Urządzenie " & pendrive & " zamontowane i zablokowane, kończę pracę...", False), True, True)
            MsgBox(LANG.translate("Urządzenie " & pendrive & " jest zamontowane. Prawdopodobnie nie postąpiłeś zgodnie z instrukcjami. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            octantClient.logout()
            Exit Function
        End If

        '*************************************************************************************************************************
        ' Uploaduj wszystkie niezbędne pliki
        '*************************************************************************************************************************
        Dim FTP_mod_zapisany As Boolean = False
        ' Working directory for the helper binaries; it is deleted again after unpacking.
        komenda_telnet("mkdir /var/files", octantClient, 0, "")
        ' In an FTP URL, %2f encodes a leading slash, so /var/files is taken from the filesystem
        ' root rather than the login directory.
        upload = upload_file_2_kathrein("ftp://" & SCmini.adres_ip & "/%2fvar/files/findfs", SCmini.appPath & "\files\findfs", "root", password)
        If upload = False Then
            write_log("Nieudany uplad pliku findfs. Kończę pracę...", True, True)
            translated_msgbox("Nieudany uplad pliku findfs. Kończę pracę...", MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            octantClient.logout()
            Exit Function
        End If
        ' Marks the uploaded helper as executable; it is later run directly by path to look up
        ' partition labels.
        komenda_telnet("chmod 755 /var/files/findfs", octantClient, 0, "")

        upload = upload_file_2_kathrein("ftp://" & SCmini.adres_ip & "/%2fvar/files/mkfs.ext3", SCmini.appPath & "\files\mkfs.ext3", "root", password)
        If upload = False Then
            write_log("Nieudany uplad pliku mkfs.ext3. Kończę pracę...", True, True)
            translated_msgbox("Nieudany uplad pliku mkfs.ext3. Kończę pracę...", MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            octantClient.logout()
            Exit Function
        End If
        komenda_telnet("chmod 755 /var/files/mkfs.ext3", octantClient, 0, "")


        '*************************************************************************************************************
        ' UTWÓRZ NOWĄ TABLICĘ PARTYCJI W /dev/sd*
        '*************************************************************************************************************
        If FTP_mod_zapisany = False Then
            ' From here the stick's contents are wiped. fdisk writes a new table, and both
            ' partitions are then formatted. Cancel ends the install before that.
            If translated_msgbox("Naciśnij OK aby oczyścić pen-a i założyć nowe partycje.", MsgBoxStyle.OkCancel, SCmini.tytul_aplikacji) = MsgBoxResult.Cancel Then
                octantClient.logout()
                Exit Function
            End If
            SCmini.wyswietl_status(LANG.translate("Tworzenie partycji...", False), True)
            ' A False result from the fdisk dialog stops the install before any formatting.
            If utworz_partycje_OCTAN(octantClient) = False Then
                write_log(LANG.translate("Błąd tworzenia partycji, kończę pracę!!!", False), True, True)
                MsgBox(LANG.translate("Błąd tworzenia partycji, kończę pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                octantClient.logout()
                Exit Function
            Else
                write_log(LANG.translate("Partycje założone poprawnie, formatowanie...", False), True, True)
            End If
        End If
        SCmini.wyswietl_status("Formatowanie partycji FAT...", True)
        '**************************************************************************************************************
        ' FORMATOWANIE PARTYCJI FAT
        '**************************************************************************************************************
        komenda_telnet("/sbin/mkdosfs " & pendrive & "1 -n BOOT ", octantClient, 0, "")
        ' findfs resolves the label back to a device. If the result does not name partition 1,
        ' this is only logged and the install goes on.
        wynik = komenda_telnet("/var/files/findfs LABEL=BOOT", octantClient, 0, "")
        If InStr(wynik, pendrive & "1") Then
            write_log(LANG.translate("Partycja FAT sformatowana poprawnie", False), True, True)
        Else
            write_log(LANG.translate("Partycja FAT po formatowaniu nie będzie prawdopodobnie widoczna przez tuner.", False), True, True)
        End If
        ' Flushes pending writes on the receiver before the next format.
        komenda_telnet("sync", octantClient, 0, "")
        '**************************************************************************************************************
        ' FORMATOWANIE PARTYCJI EXT3
        '**************************************************************************************************************
        SCmini.wyswietl_status("Formatowanie partycji EXT3...", True)
        ' Partition 2 gets ext3 labelled E2 with 4096-byte blocks, using the uploaded mkfs binary.
        komenda_telnet("/var/files/mkfs.ext3 " & pendrive & "2 -L E2 -b 4096", octantClient, 0, "")
        wynik = komenda_telnet("/var/files/findfs LABEL=E2", octantClient, 0, "")

        ' As with the FAT check, a mismatch is logged but does not stop the install.
        If InStr(wynik, pendrive & "2") Then
            write_log(LANG.translate("Partycja EXT3 sformatowana poprawnie", False), True, True)
        Else
            write_log(LANG.translate("Partycja EXT3 po formatowaniu nie będzie prawdopodobnie widoczna przez tuner.", False), True, True)
        End If
        komenda_telnet("sync", octantClient, 0, "")
        '**************************************************************************************************************
        ' ZAMONTUJ PARTYCJE P1 JAKO boot, P2 JAKO E2
        '**************************************************************************************************************
        ' "/ST*" is expanded by the shell on the receiver. The FTP upload writes to /STORAGE/USB2,
        ' so the pattern has to resolve to that directory for the image to land on partition 2.
        komenda_telnet("mount " & pendrive & "1 /ST*/USB1", octantClient, 0, "")
        komenda_telnet("mount " & pendrive & "2 /ST*/USB2", octantClient, 0, "")
        '**************************************************************************************************
        SCmini.wyswietl_status("Nagrywanie E2 mod WELVIZO", True)
        ' Removes any archive left from an earlier run before the new upload.
        komenda_telnet("rm -f /ST*/USB2/E2_mod_WELVIZO.tar.gz", octantClient, 0, "")
        ' nazwa_image is the local file chosen earlier. On failure the code waits 1 second and
        ' retries once with "%2fSTORAGE" (no extra slash); a second failure ends the install.
        upload = upload_with_progress("ftp://" + SCmini.adres_ip + "/%2f/STORAGE/USB2/E2_mod_WELVIZO.tar.gz", nazwa_image, "root", password)
        If upload = False Then
            System.Threading.Thread.Sleep(1000)
            upload = upload_with_progress("ftp://" + SCmini.adres_ip + "/%2fSTORAGE/USB2/E2_mod_WELVIZO.tar.gz", nazwa_image, "root", password)
            If upload = False Then
                write_log(LANG.translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), True, True)
                MsgBox(LANG.translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                octantClient.logout()
                Exit Function
            End If
        End If

        komenda_telnet("sync", octantClient, 0, "")
        '**************************************************************************************************************
        ' WYPAKUJ E2
        '**************************************************************************************************************
        SCmini.wyswietl_status("Rozpakowywanie E2", True)
        ' Unpacks every .gz archive in USB2 into USB2. This is the only call here that passes a
        ' nonzero third argument and a status label to komenda_telnet.
        komenda_telnet("tar -xzf /ST*/USB2/*.gz -C /ST*/USB2/", octantClient, 120, LANG.translate("Rozpakowywanie E2 ", False))
        System.Threading.Thread.Sleep(1000)
        ' Copies the kernel image (uImage) from the unpacked tree onto the FAT boot partition.
        komenda_telnet("cp /ST*/USB2/boot/uImage /ST*/USB1", octantClient, 0, "")
        ' The archive is no longer needed once unpacked; the helper directory follows it.
        komenda_telnet("rm -R /ST*/USB2/*.gz", octantClient, 0, "")
        komenda_telnet("rm -R /var/files", octantClient, 0, "")
        '*************************************************************************************************************************
        komenda_telnet("sync", octantClient, 0, "")
        System.Threading.Thread.Sleep(1000)
        komenda_telnet("sync", octantClient, 0, "")

        '*************************************************************************************************************
        octantClient.logout()

        Komunikat = LANG.translate("Instalacja Enigma2 mod WELVIZO zakończona.", False) & vbNewLine
        Komunikat = Komunikat & vbNewLine & LANG.translate("W przypadku problemów z uruchomieniem tunera wyjmij pendrive. Tuner powinien uruchomić się normalnie.", False)
        Komunikat = Komunikat & vbNewLine & LANG.translate("Pamiętaj! Prosząc o pomoc zawsze załączaj plik 'akcje.log'", False)

        ' Count 1 in Replace changes only the first occurrence of the name, e.g. adding " v." and
        ' the SCmini.wersja_softu value to the headline.
        If Not SCmini.wersja_softu = "" Then Komunikat = Replace(Komunikat, "Enigma2", "Enigma2 v." & SCmini.wersja_softu, 1)
        MsgBox(Komunikat, MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)

        MsgBox("Wyłącz tuner włącznikiem zasilania i włącz ponownie. Czekaj cierpliwie na załadowanie zainstalowanego image E2.", MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)

        SCmini.wyswietl_status(LANG.translate("Kończenie...", False), True)

        ' This registry marker is written only on the success path at the end of the install.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "EXT3", "EXT3")
        SCmini.TextBoxstatus.Visible = False
    End Function

    ''' <summary>
    ''' Drives fdisk interactively over the open telnet session. It expects pendrive to already
    ''' carry the "/dev/" prefix.
    ''' </summary>
    Private Function utworz_partycje_OCTAN(ByRef telnetclient As MinimalisticTelnet.TelnetConnection) As Boolean
        If telnetclient.IsConnected = False Then Return False
        write_log("Wysyłam komendę /sbin/fdisk " & pendrive, True, True)

        ' If the command cannot be sent, the function stops with False before waiting for any
        ' output.
        If telnetclient.WriteLine("/sbin/fdisk " & pendrive) = False Then Return False

        Dim odpowiedz As String = telnetclient.Read

        ' A single Read must already contain fdisk's "Command" prompt; otherwise the function
        ' treats fdisk as not started.
        If InStr(odpowiedz, "Command") = 0 Then
            write_log("Fdisk nie uruchomiony!!!", True, True)
            Return False
        End If
        ' Keystrokes: o makes an empty DOS partition table. n, p, 1, default start and +20M make a
        ' 20 MB primary partition 1. n, p, 2 with two defaults give partition 2 the rest of the
        ' stick. w writes the table.
        telnetclient.WriteLine("o")
        telnetclient.WriteLine("n")
        telnetclient.WriteLine("p")
        telnetclient.WriteLine("1")
        telnetclient.WriteLine("")
        telnetclient.WriteLine("+20M")

        telnetclient.WriteLine("n")
        telnetclient.WriteLine("p")
        telnetclient.WriteLine("2")
        telnetclient.WriteLine("")
        telnetclient.WriteLine("")

        telnetclient.WriteLine("w")

        '*************************
        odpowiedz = ""

        ' Up to 11 one-second reads (i = 0 to 10), stopping early once the shell prompt "#" shows
        ' up in the collected output.
        For i = 0 To 10
            System.Threading.Thread.Sleep(1000)
            odpowiedz = odpowiedz & telnetclient.Read
            If InStr(odpowiedz, "#") Then
                Exit For
            End If
        Next

        write_log(odpowiedz, True, True)
        ' This "#" result is replaced by the "Syncing disks" test right below it.
        If InStr(odpowiedz, "#") Then
            utworz_partycje_OCTAN = True
        Else
            utworz_partycje_OCTAN = False
        End If


        write_log("Wykonane akcje w fdisk: " & odpowiedz, True, True)
        If InStr(odpowiedz, "Syncing disks") Then
            write_log("Syncing disks = wszystko OK", True, True)
            utworz_partycje_OCTAN = True
        Else
            write_log("Brak Syncing disks = coś chyba nie tak :-(", True, True)
            utworz_partycje_OCTAN = False
        End If

        write_log("Sprawdzam występowanie partycji " & pendrive & "1 komendą cat /proc/partitions", True, True)
        If telnetclient.WriteLine("cat /proc/partitions") = False Then Return False
        ' Mid(pendrive, 6) drops the five characters "/dev/", e.g. "/dev/sdb" gives "sdb", so the
        ' test below looks for "sdb1".
        odpowiedz = telnetclient.Read
        write_log(odpowiedz, True, True)
        ' Later checks overwrite earlier ones. If partition 1 appears in /proc/partitions, which
        ' names it without "/dev/", the function returns True, whatever the fdisk output showed.
        If InStr(odpowiedz, Mid(pendrive, 6) & "1") Then
            write_log("Partycja znaleziona", True, True)
            utworz_partycje_OCTAN = True
        End If

    End Function

End Module
