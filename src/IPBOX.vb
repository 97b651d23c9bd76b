' Drives a guided installation onto a USB stick attached to a receiver: it asks the user questions
' through message boxes, reaches the receiver over telnet and FTP, prepares an ext3 partition
' labelled SOFTUSB2, unpacks a boot-manager package and an image archive onto it, and then sets up
' a two-entry boot menu. ipbox_install runs the whole sequence from top to bottom and stops at
' most failed checks, logging out of the telnet session on most exits after login. Module fields
' hold the login, the detected device and the chosen flash type, and ipbox_install rewrites them
' as it goes. utworz_partycje_IPBOX relies on pendrive already being a full /dev path. Other state
' is shared through SCmini fields and the HKEY_CURRENT_USER\SCmini registry key.
Imports System.Threading
Imports System.Security.Principal
Module IPBOX
    ''' <summary>
    ''' Flash-type tag set by the three yes/no questions in ipbox_install; it becomes part of the
    ''' label of boot menu entry 1.
    ''' </summary>
    Dim typ_boxa As String = ""
    Dim root As String = "root"
    ''' <summary>
    ''' Used for the telnet login and for every FTP upload; it is replaced when the third flash type
    ''' is confirmed.
    ''' </summary>
    Dim password As String = "relook"
    Dim bramka As String = ""
    Dim maska As String = "255.255.255.0"
    Dim serwer As String = bramka
    ''' <summary>
    ''' Starts as a bare device name. ipbox_install later prefixes it with "/dev/", and
    ''' utworz_partycje_IPBOX depends on that prefix being present.
    ''' </summary>
    Dim pendrive As String = "sda"
    Dim softusb2_install_command As String = "./softusb2.sh install ipbox"
    Dim softusb2_set_device_command As String = "./softusb2.sh set device usb ext3 SOFTUSB2 0:1"
    Dim softusb2_set_net_command As String = "./softusb2.sh set net "
    Dim bootmenu_items_command As String = "./softusb2.sh set bootmenu 2 5"
    Dim bootmenuitem1_command As String = "./softusb2.sh set flash "
    Dim bootmenuitem2_command As String = "./softusb2.sh set image 2 'WELVIZO E2-7.1' e2 partdir '/images/E2_mod_WELVIZO.image' SOFTUSB2 0:1"
    ''' <summary>
    ''' Tells the user to switch software and enter standby, then asks for an image file through
    ''' image_2_upload.
    ''' </summary>
    Public Function ipbox_update()
        MsgBox("update")
        translated_msgbox("Jeśli masz uruchomioną E2 z pozycji 2 bootmenu, przełącz się na inny soft (np. we flash) i naciśnij OK (UWAGA: pendrive ma być cały czas podłączony)", MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        translated_msgbox("Przełącz tuner w tryb czuwania i naciśnij OK", MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        Dim plik As String
        plik = image_2_upload()
        ' A result equal to "false" in any letter case is how image_2_upload signals that no file
        ' was chosen.
        If LCase(plik) = "false" Then
        End If
    End Function
    ''' <summary>
    ''' Runs the full install as one long sequence. It confirms with the user, picks the archive and
    ''' version, identifies the flash type, finds and checks the receiver address, logs in over
    ''' telnet, reads the network settings, finds and unmounts the stick, partitions and formats it,
    ''' uploads and unpacks the files, and finally configures the boot menu.
    ''' </summary>
    Public Function ipbox_install()
        write_log(LANG.translate("Wybrano instalację dla IPBOX-a", False), True, True)
        Dim info As String = LANG.translate("Ten instalator pomoże Ci zainstalować E2 na partycji EXT3 z wykorzystaniem SoftUSB2.", False)
        info = info & vbCrLf & LANG.translate("Został napisany z myślą o średnio zaawansowanych użytkownikach, gdyż:", False)
        info = info & vbCrLf & LANG.translate("- korzysta z typu partycji nieobsługiwanej przez Windows,", False)
        info = info & vbCrLf & LANG.translate("- Enigma jest rozpakowana do katalogu,", False)
        info = info & vbCrLf & LANG.translate("- Autor założył, że użytkownik wie co robi udostępniając więcej opcji, co może się skonczyć...katastrofą", False)
        info = info & vbCrLf & LANG.translate("Czyni go znacznie trudniejszym dla początkujących użytkowników.", False)
        info = info & vbCrLf & LANG.translate("Do poprawnego działania muszą być spełnione następujące (standardowe) wymagania:", False)
        info = info & vbCrLf & LANG.translate("- nazwa użytkownika (login) musi być root,", False)
        info = info & vbCrLf & LANG.translate("- hasło użytkownika musi być standardowe.", False)
        info = info & vbCrLf
        info = info & vbCrLf & LANG.translate("UWAGA: Soft we flashu MUSI być oparty na DGS!!!", False)
        info = info & vbCrLf & vbCrLf & LANG.translate("Czy chcesz kontynuować?", False)
        ' Answering No here ends the run before anything touches the receiver.
        Dim wynik As MsgBoxResult = MsgBox(info, MsgBoxStyle.Question Or MsgBoxStyle.YesNo, SCmini.tytul_aplikacji)
        If wynik = MsgBoxResult.No Then
            write_log(LANG.translate("Wyjście z aplikacji na życzenie użytkownika", False), True, True)
            Exit Function
        End If
        info = LANG.translate("UWAGA: W przypadku wystąpienia jakichkolwiek problemów z wykorzystaniem programu, prosimy postępować zgodnie z opisem w pliku akcje.log", False)
        info = info & vbCrLf & vbCrLf & LANG.translate("Kluczowym dla poprawności działania programu, jest wykonywanie WSZYSTKICH opisanych kroków, nawet, jeśli wydają się niepotrzebne.", False)
        MsgBox(info, MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
        Dim plik As String
        plik = image_2_upload()
        If LCase(plik) = "false" Then
            Exit Function
        End If
        write_log(LANG.translate("Wybrano instalację: ", False) & plik, True, True)
        ' The version is taken from the file name after the last backslash: the first
        ' four-character window that IsNumeric accepts. For "D:\x\image-7123-full.tar.gz", the
        ' name is "image-7123-full.tar.gz", and the window at position 7 is "7123".
        SCmini.wersja_softu = Mid(plik, InStrRev(plik, "\") + 1)
        ' Windows start at positions 1 through Len-4, so a four-digit run that ends on the last
        ' character is never examined. If no window matches, the whole file name stays, fails
        ' IsNumeric and triggers the prompt below.
        For i = 1 To Len(SCmini.wersja_softu) - 4
            If IsNumeric(Mid(SCmini.wersja_softu, i, 4)) Then
                SCmini.wersja_softu = Mid(SCmini.wersja_softu, i, 4)
                Exit For
            End If
        Next
        If Not IsNumeric(SCmini.wersja_softu) Then
            SCmini.wersja_softu = InputBox("Podaj wersję E2:", SCmini.tytul_aplikacji)
        End If
        write_log("Wersja E2: " & SCmini.wersja_softu, True, True)
        ' The three questions are asked in turn and the first Yes wins. Three No answers end the
        ' run.
        wynik = translated_msgbox("Czy korzystasz z DGS?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, SCmini.tytul_aplikacji)
        If wynik = MsgBoxResult.Yes Then
            typ_boxa = "DGS"
            bootmenuitem1_command = bootmenuitem1_command & "'Flash DGS'"
        Else
            wynik = MsgBox(LANG.translate("Czy korzystasz z NLB?", False), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, SCmini.tytul_aplikacji)
            If wynik = MsgBoxResult.Yes Then
                typ_boxa = "NLB"
                bootmenuitem1_command = bootmenuitem1_command & "'Flash NLB'"
            Else
                wynik = MsgBox(LANG.translate("Czy korzystasz z SifTeam?", False), MsgBoxStyle.YesNo Or MsgBoxStyle.Question, SCmini.tytul_aplikacji)
                If wynik = MsgBoxResult.Yes Then
                    typ_boxa = "Sifteam"
                    ' This alternate password is then used for the telnet login and for all later
                    ' FTP uploads.
                    password = "sifteam"
                    bootmenuitem1_command = bootmenuitem1_command & "'Flash SifTeam'"
                Else
                    MsgBox(LANG.translate("Nie potwierdziłeś żadnego oprogramowania, przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                    Exit Function
                End If
            End If
        End If
        write_log(LANG.translate("Wybrano typ softu we flash: ", False) & typ_boxa, True, True)
        MsgBox(LANG.translate("Odłącz wszystkie urządzenia USB podłączone do tunera i naciśnij OK", False), MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        MsgBox(LANG.translate("Uruchom soft z softem opartym na DGS, a po ukazaniu się obrazu naciśnij OK", False), MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        MsgBox(LANG.translate("Ustaw w Menu tryb wyłączania jako ""Standby"" a nie ""Wyłącz"" i naciśnij OK", False), MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        MsgBox(LANG.translate("Przejdź do trybu standby i naciśnij OK", False), MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        Dim info_dla_ip As String
        info_dla_ip = LANG.translate("Podaj adres IP tunera:", False)
        ' The loop first tests the address already held in SCmini.adres_ip, so no prompt appears
        ' if that address answers. The answer call constrains input to a dotted-quad pattern. The
        ' prompt text is changed after the first attempt, so only retries show the error wording.
        Do While Not is_Kathrein_alive(SCmini.adres_ip)
            SCmini.adres_ip = answer(info_dla_ip, "Konfiguracja PKToolbox", "", "\b(?:\d{1,3}\.){3}\d{1,3}\b")
            info_dla_ip = LANG.translate("Podano błędny adres IP. Spróbuj jeszcze raz, lub zostaw puste pole, aby wyjść z programu:", False) & vbCrLf
            If SCmini.adres_ip = "127.0.0.1" Then
                write_log(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), True, True)
                MsgBox(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                Exit Function
            End If
        Loop
        write_log(LANG.translate("Sprawdzanie podanego adresu IP: ", False) & SCmini.adres_ip, True, True)
        If Not is_Kathrein_alive(SCmini.adres_ip) Then
            write_log(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Exit Function
        Else
            write_log("Tuner odpowiada na ping", True, True)
        End If
        ' The address is stored under HKEY_CURRENT_USER\SCmini only after it has answered the
        ' check above.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "IP", SCmini.adres_ip)
        If Not is_Kathrein_alive(SCmini.adres_ip) Then
            write_log(LANG.translate("Tuner nie odpowiada na zapytania. Sprawdź, czy w trybie uśpienia widac zegarek na wyświetlaczu. Przerywam pracę!!!", False), True, True)
            MsgBox(LANG.translate("Tuner nie odpowiada na zapytania. Sprawdź, czy w trybie uśpienia widac zegarek na wyświetlaczu. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Exit Function
        End If
        MsgBox(LANG.translate("Podłącz pendrive do slotu USB i naciśnij OK", False), MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        SCmini.wyswietl_status(LANG.translate("Czekaj...", False), True)
        ' Waits 20 seconds after the user plugs in the stick, so the device can appear before
        ' /proc/partitions is read.
        Thread.Sleep(20000)
        SCmini.TextBoxstatus.Visible = True
        SCmini.Refresh()
        SCmini.wyswietl_status(LANG.translate("Logowanie do tunera...", False), True)
        Dim telnetclient As MinimalisticTelnet.TelnetConnection = New MinimalisticTelnet.TelnetConnection(SCmini.adres_ip, 23)
        ' The login result is only logged; the steps that follow run whatever it says.
        Dim status_przygotowania As String = telnetclient.Login(root, password, 350)
        write_log(LANG.translate("Status podłączenia: ", False) & status_przygotowania, True, True)
        Dim maska_tunera As String
        Dim bramka_tunera As String
        Dim serwer_tunera As String
        Dim s As String = ""
        SCmini.wyswietl_status(LANG.translate("Szukanie maski...", False), True)
        s = komenda_telnet("ifconfig", telnetclient, 0, "")
        If InStr(s, "Mask:") Then
            s = Mid(s, InStr(s, "Mask:") + 5)
            s = Mid(s, 1, InStr(s, vbLf) - 1)
            s = Replace(s, vbCr, "")
            maska_tunera = s
            write_log(LANG.translate("Znaleziona maska: ", False) & maska_tunera, True, True)
        Else
            maska_tunera = InputBox(LANG.translate("Podaj maskę:", False), SCmini.tytul_aplikacji)
            write_log(LANG.translate("Podana maska: ", False) & maska_tunera, True, True)
        End If
        SCmini.wyswietl_status(LANG.translate("Szukanie bramy...", False), True)
        s = komenda_telnet("route", telnetclient, 0, "")
        s = Mid(s, InStr(s, "default") + 7)
        s = LTrim(s)
        s = Mid(s, 1, InStr(s, " ") - 1)
        bramka_tunera = s
        write_log(LANG.translate("Znaleziona brama: ", False) & bramka_tunera, True, True)
        write_log(LANG.translate("Sprawdzenie, czy brama odpowiada", True), True, True)
        s = komenda_telnet("ping -c 1 " & bramka_tunera & " | grep ""PING""", telnetclient, 0, "")
        If InStr(s, "PING") Then
            bramka_tunera = Mid(s, InStr(s, "(") + 1)
            bramka_tunera = Mid(bramka_tunera, 1, InStr(bramka_tunera, ")") - 1)
            write_log(LANG.translate("Potwierdzony adres bramy: ", False) & bramka_tunera, True, True)
        Else
            bramka_tunera = InputBox(LANG.translate("Podaj adres bramy:", False), SCmini.tytul_aplikacji)
            write_log(LANG.translate("Podany adres bramy: ", False) & bramka_tunera, True, True)
        End If
        komenda_telnet("ps", telnetclient, 0, "")
        ' The server address handed to the boot manager is the gateway address.
        serwer_tunera = bramka_tunera
        SCmini.wyswietl_status(LANG.translate("Szukanie urządzenia...", False), True)
        ' sdb is checked before sda, so sdb wins when both are listed. If neither is found,
        ' pendrive keeps its earlier value, and the check below decides.
        s = komenda_telnet("cat /proc/partitions | grep sd", telnetclient, 0, "")
        If InStr(s, "sdb") Then
            write_log(LANG.translate("Znaleziono urządzenie /dev/sdb", False), True, True)
            pendrive = "sdb"
        Else
            write_log(LANG.translate("Nie znaleziono urządzenia /dev/sdb, pen musi być na sda, sprawdzam...", False), True, True)
            If InStr(s, "sda") Then
                write_log(LANG.translate("Znaleziono urządzenie /dev/sda", False), True, True)
                pendrive = "sda"
            Else
                write_log(LANG.translate("Nie znaleziono urządzenia /dev/sda", False), True, True)
            End If
        End If
        SCmini.wyswietl_status(LANG.translate("Sprawdzanie konfiguracji...", False), True)
        s = komenda_telnet("cat /proc/partitions", telnetclient, 0, "")
        If InStr(s, pendrive) Then
            write_log(LANG.translate("Znaleziono urządzenie /dev/", False) & pendrive, True, True)
        Else
            write_log(LANG.translate("Nie znaleziono urządzenia /dev/", False) & pendrive & LANG.translate(", kończę pracę...", False), True, True)
            MsgBox(LANG.translate("Nie znaleziono urządzenia /dev/", False) & pendrive & LANG.translate(". Prawdopodobnie nie postąpiłeś zgodnie z instrukcjami. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            telnetclient.logout()
            Exit Function
        End If
        ' From here on, pendrive is a full path such as "/dev/sdb", and partition 1 is
        ' "/dev/sdb1".
        pendrive = "/dev/" & pendrive
        SCmini.wyswietl_status(LANG.translate("Sprawdzanie czy pen jest zamontowany...", False), True)
        s = komenda_telnet(" mount | grep '" & pendrive & "'", telnetclient, 0, "")
        ' Every mount of partition 1 is force-unmounted before partitioning.
        If InStr(s, pendrive & "1") Then
            SCmini.wyswietl_status(LANG.translate("Odmontowywanie " & pendrive & "1...", False), True)
            write_log(LANG.translate("Odmontowywanie " & pendrive & "1...", False), True, True)
            Dim mnt As String = ""
            ' Each mount line reads "device on mountpoint type fs". A pass starts at the next
            ' line of partition 1; the mount point is the text between " on " and " type". The
            ' search then moves past "type" to reach the next entry for partition 1.
            Do While InStr(s, pendrive & "1")
                s = Mid(s, InStr(s, pendrive & "1"))
                ' For "/dev/sdb1 on /media/usb type ext3", "type" starts at 25, so mnt becomes the
                ' first 23 characters. "on" starts at 11, so the text from 14 on is "/media/usb".
                mnt = Mid(s, 1, InStr(s, "type") - 2)
                mnt = Mid(mnt, InStr(s, "on") + 3)
                komenda_telnet(" umount -f " & mnt, telnetclient, 0, "")
                s = Mid(s, InStr(s, "type") + 1)
            Loop
        End If
        ' This matches the bare device path, so any still-mounted partition of the stick, not only
        ' partition 1, stops the run.
        s = komenda_telnet(" mount | grep ""/dev/sd""", telnetclient, 0, "")
        If InStr(s, pendrive) Then
            write_log(LANG.translate("Urządzenie " & pendrive & " zamontowane i zablokowane, kończę pracę...", False), True, True)
            MsgBox(LANG.translate("Urządzenie " & pendrive & " jest zamontowane. Prawdopodobnie nie postąpiłeś zgodnie z instrukcjami. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            telnetclient.logout()
            Exit Function
        End If
        Dim full As Boolean = False
        Dim send_ok As Boolean
        ' The %2f in the FTP URL makes /tmp an absolute path rather than one relative to the
        ' login's home directory.
        send_ok = upload_file_2_kathrein("ftp://" & SCmini.adres_ip & "/%2ftmp/findfs", SCmini.appPath & "\files\findfs", "root", password)
        If Not send_ok Then
            write_log("Nieudany uplad pliku findfs. Kończę pracę...", True, True)
            translated_msgbox("Nieudany uplad pliku findfs. Kończę pracę...", MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            telnetclient.logout()
            Exit Function
        End If
        komenda_telnet("chmod 755 /tmp/findfs", telnetclient, 0, "")
        ' findfs resolves the label to a device. If it names partition 1, the user may keep the
        ' partition, which sets full and skips repartitioning.
        s = komenda_telnet("/tmp/findfs LABEL=SOFTUSB2", telnetclient, 0, "")
        If InStr(s, pendrive & "1") Then
            write_log("Partycja rozpoznana", True, True)
            wynik = translated_msgbox("Znaleziono partycję SOFTUSB2. Czy chcesz ją użyć?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, SCmini.nazwa_softu)
            If wynik = MsgBoxResult.Yes Then
                write_log("Użytkownik zdecydował o wykorzystaniu istniejącej partycji", True, True)
                full = True
            Else
                write_log("Użytkownik zdecydował o ponownym założeniu partycji", True, True)
            End If
        Else
            write_log("Partycja nierozpoznana trzeba ją utworzyć i sformatować", True, True)
        End If
        If full = False Then
            Dim busybox_send_ok As Boolean
            ' Cancel here is the last exit before the stick is repartitioned.
            If translated_msgbox("Naciśnij OK aby sformatować dysk i zainstalować E2.", MsgBoxStyle.OkCancel, SCmini.tytul_aplikacji) = MsgBoxResult.Cancel Then
                telnetclient.logout()
                Exit Function
            End If
            SCmini.wyswietl_status(LANG.translate("Tworzenie partycji...", False), True)
            ' busybox is uploaded because utworz_partycje_IPBOX runs its fdisk. It is deleted
            ' again once the partition exists.
            busybox_send_ok = upload_file_2_kathrein("ftp://" & SCmini.adres_ip & "/%2ftmp/busybox", SCmini.appPath & "\files\busybox", "root", password)
            If Not busybox_send_ok Then
                write_log(LANG.translate("Nieudany uplad pliku busybox. Kończę pracę...", False), True, True)
                MsgBox(LANG.translate("Nieudany uplad pliku busybox. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                telnetclient.logout()
                Exit Function
            End If
            write_log(LANG.translate("Podłączanie do serwisu telnet pod adresem: ", False) & SCmini.adres_ip, True, True)
            komenda_telnet("chmod 755 /tmp/busybox", telnetclient, 0, "")
            If Not utworz_partycje_IPBOX(telnetclient) Then
                write_log(LANG.translate("Błąd tworzenia partycji, kończę pracę!!!", False), True, True)
                MsgBox(LANG.translate("Błąd tworzenia partycji, kończę pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                telnetclient.logout()
                Exit Function
            End If
            write_log(LANG.translate("Partycja założona poprawnie, formatowanie...", False), True, True)
            komenda_telnet("rm -f /tmp/busybox", telnetclient, 0, "")
        End If
        SCmini.wyswietl_status("Formatowanie partycji...", True)
        ' Formatting runs in both branches. The SOFTUSB2 label it sets is what findfs looks up and
        ' what the boot-manager device setting refers to.
        komenda_telnet("/sbin/mkfs.ext3 " & pendrive & "1 -L SOFTUSB2 ", telnetclient, 0, "")
        s = komenda_telnet("/tmp/findfs LABEL=SOFTUSB2", telnetclient, 0, "")
        If InStr(s, pendrive & "1") Then
            write_log(LANG.translate("Partycja sformatowana poprawnie", False), True, True)
        Else
            ' A failed label check is only logged, and the run continues.
            write_log(LANG.translate("Partycja po formatowaniu nie będzie prawdopodobnie widoczna przez SoftUSB2.", False), True, True)
        End If
        komenda_telnet("sync", telnetclient, 0, "")
        SCmini.wyswietl_status(LANG.translate("Nagrywanie softusb2...", False), True)
        send_ok = upload_file_2_kathrein("ftp://" & SCmini.adres_ip & "/%2ftmp/softusb2.tar.gz", SCmini.appPath & "\files\softusb2.tar.gz", "root", password)
        If Not send_ok Then
            write_log(LANG.translate("Nieudany uplad pliku softusb2.tar.gz. Kończę pracę...", False), True, True)
            MsgBox(LANG.translate("Nieudany uplad pliku softusb2.tar.gz. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            SCmini.Close()
            telnetclient.logout()
            Exit Function
        End If
        SCmini.wyswietl_status(LANG.translate("Montowanie partycji...", False), True)
        ' The partition is mounted at /tmp/configurator, and the directories that the boot-manager
        ' package, the image and the archive expect are created on it.
        komenda_telnet("mkdir /tmp/configurator", telnetclient, 0, "")
        komenda_telnet("mount " & pendrive & "1 /tmp/configurator -t ext3", telnetclient, 0, "")
        komenda_telnet("mkdir /tmp/configurator/softusb2", telnetclient, 0, "")
        komenda_telnet("mkdir /tmp/configurator/images", telnetclient, 0, "")
        komenda_telnet("mkdir /tmp/configurator/archives", telnetclient, 0, "")
        ' tar is given no target directory, so this cd decides where the package is unpacked.
        komenda_telnet("cd /tmp/configurator/softusb2", telnetclient, 0, "")
        SCmini.wyswietl_status(LANG.translate("Instalacja SoftUSB2...", False), True)
        komenda_telnet("tar -xzf /tmp/softusb2.tar.gz", telnetclient, 0, "")
        komenda_telnet("sync", telnetclient, 0, "")
        write_log("Przygotowanie dysku i instalacja softusb2 zakończona. Uruchamiam instalację E2", True, True)
        SCmini.wyswietl_status("Instalacja E2", True)
        ' A stale archive from an earlier run is removed before the new upload.
        komenda_telnet("rm -f /tmp/configurator/archives/E2_mod_WELVIZO.tar.gz", telnetclient, 0, "")
        s = komenda_telnet("ls /tmp/configurator/images", telnetclient, 0, "")
        If Not InStr(s, "E2_mod_WELVIZO.image") > 0 Then
            write_log("Brak katalogu E2_mod_WELVIZO.image, zakładam...", True, True)
            komenda_telnet("mkdir /tmp/configurator/images/E2_mod_WELVIZO.image", telnetclient, 0, "")
        Else
            write_log("Katalog E2_mod_WELVIZO istnieje, kasuję jego zawartość...", True, True)
            komenda_telnet("rm -fr /tmp/configurator/images/E2_mod_WELVIZO.image/*", telnetclient, 0, "")
        End If
        s = komenda_telnet("ls /tmp/configurator/images/E2_mod_WELVIZO.image", telnetclient, 0, "")
        ' Keeps only the text before the last line feed, with carriage returns removed. Anything
        ' left over means files remain in the image directory.
        s = Mid(s, 1, InStrRev(s, vbLf) - 1)
        s = Replace(s, vbCr, "")
        If Len(s) > 0 Then
            translated_msgbox("Katalog E2_mod_WELVIZO.image nie został poprawnie wyczyszczony. Spróbuj go skasować ręcznie poprzez FTP i ponów próbę instalacji", MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
            telnetclient.logout()
            Exit Function
        End If
        SCmini.wyswietl_status("Nagrywanie E2 mod WELVIZO", True)

        ' A failed upload is retried once after a one-second pause; a second failure ends the run.
        send_ok = upload_with_progress("ftp://" & SCmini.adres_ip & "/%2ftmp/configurator/archives/E2_mod_WELVIZO.tar.gz", plik, "root", password)
        If Not send_ok Then
            Thread.Sleep(1000)
            send_ok = upload_with_progress("ftp://" & SCmini.adres_ip & "/%2ftmp/configurator/archives/E2_mod_WELVIZO.tar.gz", plik, "root", password)
            If Not send_ok Then
                write_log(LANG.translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), True, True)
                MsgBox(LANG.translate("Nieudany uplad pliku E2_mod_WELVIZO.part. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                telnetclient.logout()
                Exit Function
            End If
        End If
        komenda_telnet("sync", telnetclient, 0, "")

        SCmini.wyswietl_status("Rozpakowywanie E2", True)
        komenda_telnet("tar -xzf /tmp/configurator/archives/E2_mod_WELVIZO.tar.gz -C /tmp/configurator/images/E2_mod_WELVIZO.image/", telnetclient, 120, LANG.translate("Rozpakowywanie E2 ", False))
        ' Repeated syncs with pauses make sure the unpacked files are written to the stick before
        ' the boot loader is changed.
        Thread.Sleep(1000)
        komenda_telnet("sync", telnetclient, 0, "")
        Thread.Sleep(1000)
        write_log("dajmy czas tunerowi na przemielenie wszystkiego", True, True)
        komenda_telnet("sync", telnetclient, 0, "")
        Thread.Sleep(1000)
        SCmini.wyswietl_status(LANG.translate("Aktywacja 2nd Uboota...", False), True)
        komenda_telnet("cd /tmp/configurator/softusb2", telnetclient, 0, "")
        s = komenda_telnet("./softusb2.sh install ipbox", telnetclient, 0, "")
        s = komenda_telnet("./softusb2.sh set net " & SCmini.adres_ip & " " & maska_tunera & " " & bramka_tunera & " " & serwer_tunera, telnetclient, 0, "")
        s = komenda_telnet("./softusb2.sh set device usb ext3 SOFTUSB2 0:1", telnetclient, 0, "")
        SCmini.wyswietl_status(LANG.translate("Tworzenie BootMENU...", False), True)
        komenda_telnet("cd /tmp/configurator/softusb2", telnetclient, 0, "")
        s = komenda_telnet("./softusb2.sh set bootmenu 2 5", telnetclient, 0, "")
        s = komenda_telnet("./softusb2.sh set flash dgs", telnetclient, 0, "")
        ' Entry 1 boots the flash, with its label built from typ_boxa.
        s = komenda_telnet("./softusb2.sh set image 1 'Flash-" & typ_boxa & "' dgs flash", telnetclient, 0, "")
        ' wersja_softu is empty only when the user cleared the version prompt. Otherwise, entry
        ' 2's label gains a dash and the version.
        If SCmini.wersja_softu = "" Then
            s = komenda_telnet("./softusb2.sh set image 2 'WELVIZO Enigma2' e2 partdir '/images/E2_mod_WELVIZO.image' SOFTUSB2 0:1", telnetclient, 0, "")
        Else
            s = komenda_telnet("./softusb2.sh set image 2 'WELVIZO E2-" & SCmini.wersja_softu & "' e2 partdir '/images/E2_mod_WELVIZO.image' SOFTUSB2 0:1", telnetclient, 0, "")
        End If
        s = komenda_telnet("./softusb2.sh status", telnetclient, 0, "")
        s = komenda_telnet("./softusb2.sh set lastboot 2", telnetclient, 0, "")
        komenda_telnet("sync", telnetclient, 0, "")
        telnetclient.logout()
        info = LANG.translate("Instalacja Enigma2 mod WELVIZO na SoftUSB2 zakończona.", False) & vbCrLf
        info = info & vbCrLf & LANG.translate("W przypadku problemów z uruchomieniem tunera wyjmij pendrive. Tuner powinien uruchomić się normalnie.", False)
        info = info & vbCrLf & LANG.translate("Gdy BootMENU się nie aktywuje prawdopodobnie nie używasz standardowego U-boota.", False)
        info = info & vbCrLf & LANG.translate("Pamiętaj! Prosząc o pomoc zawsze załączaj plik 'akcje.log'", False)
        ' The version is added by replacing the word in the translated text, so it appears only if
        ' the translation contains "Enigma2".
        If SCmini.wersja_softu <> "" Then
            info = Replace(info, "Enigma2", "Enigma2 v." & SCmini.wersja_softu)
        End If
        MsgBox(info, MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        MsgBox("Wyłącz tuner włącznikiem zasilania i włącz ponownie. Czekaj cierpliwie na załadowanie zainstalowanego image E2.", MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        SCmini.wyswietl_status(LANG.translate("Kończenie...", False), True)
        ' This registry marker is written only when the run reaches the end.
        My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "EXT3", "EXT3")
        SCmini.TextBoxstatus.Visible = False
    End Function
    ''' <summary>
    ''' Partitions the stick with fdisk from the uploaded busybox, using pendrive as a full /dev
    ''' path. It gives up at once if the connection is down, a write fails or the fdisk prompt does
    ''' not appear. The returned value is settled by the later checks: True when fdisk reports
    ''' Syncing disks, or when /proc/partitions lists partition 1.
    ''' </summary>
    Private Function utworz_partycje_IPBOX(ByRef telnetclient As MinimalisticTelnet.TelnetConnection) As Boolean
        If Not telnetclient.IsConnected Then
            Return False
        End If
        write_log("Wysyłam komendę /tmp/busybox fdisk " & pendrive, True, True)
        If Not telnetclient.WriteLine("/tmp/busybox fdisk " & pendrive) Then
            Return False
        End If
        Dim odpowiedz As String = telnetclient.Read()
        ' fdisk's interactive prompt begins with "Command"; its absence means fdisk did not start.
        If InStr(odpowiedz, "Command") = 0 Then
            write_log("Fdisk nie uruchomiony!!!", True, True)
            Return False
        End If
        ' The keystrokes create a new DOS partition table (o), then a new primary partition (n, p)
        ' numbered 1 that starts at cylinder 1. An empty line accepts the default end, and w
        ' writes the table.
        telnetclient.WriteLine("o")
        telnetclient.WriteLine("n")
        telnetclient.WriteLine("p")
        telnetclient.WriteLine("1")
        telnetclient.WriteLine("1")
        telnetclient.WriteLine("")
        telnetclient.WriteLine("w")
        odpowiedz = ""
        ' Collects output over up to 11 reads, one second apart, stopping early once either shell
        ' prompt appears.
        For i As Integer = 0 To 10
            Thread.Sleep(1000)
            odpowiedz = odpowiedz & telnetclient.Read()
            If InStr(odpowiedz, "#") Then
                Exit For
            End If
            If InStr(odpowiedz, "[SifTeam]$") Then
                Exit For
            End If
        Next
        write_log(odpowiedz, True, True)
        If InStr(odpowiedz, "#") Or InStr(odpowiedz, "[SifTeam]$") Then
            utworz_partycje_IPBOX = True
        Else
            utworz_partycje_IPBOX = False
        End If
        write_log("Wykonane akcje w fdisk: " & odpowiedz, True, True)
        ' This overwrites the prompt-based result above, so the outcome so far depends only on
        ' "Syncing disks".
        If InStr(odpowiedz, "Syncing disks") Then
            write_log("Syncing disks = wszystko OK", True, True)
            utworz_partycje_IPBOX = True
        Else
            write_log("Brak Syncing disks = coś chyba nie tak :-(", True, True)
            utworz_partycje_IPBOX = False
        End If
        write_log("Sprawdzam występowanie partycji " & pendrive & "1 komendą cat /proc/partitions", True, True)
        If Not telnetclient.WriteLine("cat /proc/partitions") Then
            Return False
        End If
        odpowiedz = telnetclient.Read()
        write_log(odpowiedz, True, True)
        ' Mid from position 6 strips "/dev/" because /proc/partitions lists bare names. "/dev/sdb"
        ' becomes "sdb", and the search is for "sdb1".
        If InStr(odpowiedz, Mid(pendrive, 6) & "1") Then
            write_log("Partycja znaleziona", True, True)
            utworz_partycje_IPBOX = True
        End If
    End Function
End Module
