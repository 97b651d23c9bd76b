''' <summary>
''' Advanced-tools dialog for a tuner reached over the network. Some buttons open other modal
''' dialogs; the unpack handler and the backup handler drive the tuner over telnet and FTP. Both
''' tuner handlers share one sequence: read the last IP from the registry, loop until the tuner
''' answers, save the IP, log in, and reuse /tmp/configurator if it is already mounted. Otherwise
''' they upload findfs, locate the labelled partition, mount it and confirm that the mount holds an
''' images directory. Only after that does the unpack handler upload an archive and run softusb2.sh,
''' or the backup handler run tar. Every exit after login calls logout, and status text goes to
''' SCmini's status box.
''' </summary>
Public Class adv_form
    ' Ta procedura obsluguje zdarzenie klikniecia przycisku 
    ' OK wyswietlana formy. 
    ' Dodanie kodu sprawdzajacego poprawnosc wprowadzonych danych jest mile widziane. 
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Setting DialogResult first lets a caller of ShowDialog read OK after Close returns.
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    ' Ta procedura obsluguje zdarzenie klikniecia przycisku 
    ' Cancel wyswietlana formy. 
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        ' Cancel also resets the main form's status box, so any status text left by the tuner
        ' operations disappears once the dialog closes.
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

        SCmini.TextBoxstatus.Text = ""
        SCmini.TextBoxstatus.Visible = False

        Me.Close()

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Each tool dialog is modal, so this form stays blocked until that dialog closes.
        BootMenu.ShowDialog()
    End Sub

    Private Sub Button_kopia_e2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_kopia_e2.Click
        adv_backup_restore.ShowDialog()
    End Sub

    Private Sub Button_rozpakowanie_e2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_rozpakowanie_e2.Click

        ' The filesystem is asked as two yes/no questions: EXT3 first, then FAT only if EXT3 is
        ' refused. Refusing both exits, so fat is True only for an explicit FAT answer.
        Dim fat As Boolean = False
        Dim odp As MsgBoxResult = MsgBox("Pen sformatowany na EXT3?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, SCmini.tytul_aplikacji)

        If odp = MsgBoxResult.No Then
            odp = MsgBox("Pen sformatowany na FAT?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, SCmini.tytul_aplikacji)
            If odp = MsgBoxResult.No Then
                write_log(LANG.translate("Wyjście z aplikacji na życzenie użytkownika", False), True, True)
                Exit Sub
            Else
                write_log("Wybrano partycję FAT", True, True)
                fat = True
            End If
        Else
            write_log("Wybrano partycję EXT3", True, True)
        End If

        Dim nr_odp As MsgBoxResult
        ' Unpacking into a directory is offered only for EXT3. For FAT, nr_odp is forced to No, so
        ' control goes straight to the image-creation question.
        If fat = False Then
            nr_odp = MsgBox("Czy chcesz rozpakować dystrybucję E2 do katalogu?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Instalacja E2")
        Else
            nr_odp = MsgBoxResult.No
        End If

        If nr_odp = MsgBoxResult.Yes Then

            translated_msgbox("Pamiętaj, co się stanie jak rozpakujesz nową dystrybucję do aktualnie uruchomionej... ;-)", MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)

            Dim sciezka_plik As String
            ' image_2_upload signals a cancelled selection by returning the text "false"; the
            ' LCase comparison also catches "False" or "FALSE".
            sciezka_plik = functions.image_2_upload()
            If LCase(sciezka_plik) = "false" Then
                Exit Sub
            End If

            'katalog na rozpakowanie
            Dim pyt As String
            pyt = "Podaj nazwę katalogu w którym ma być rozpakowana dystrybucja:" & vbNewLine
            pyt = pyt & "Podanie samej nazwy spowoduje utworzenie katalogu /images/<nazwa>" & vbNewLine
            pyt = pyt & "Podanie nazwy z ukośnikiem spodowuje utworzenie katalogu /<nazwa>" & vbNewLine
            ' InputBox returns an empty string both for an empty entry and for Cancel, so either
            ' one ends the handler before anything is unpacked.
            Dim kat_docelowy As String = InputBox(pyt, "Gdzie rozpakować dystrybucję?")
            If kat_docelowy = "" Then
                MsgBox("Nie podano nazwy katalogu, kończę pracę...")
                Exit Sub
            End If
            'wywolanie rozpakowania obrazu
            only_update_e2(sciezka_plik, kat_docelowy, False)

        Else

            nr_odp = MsgBox("Czy utworzyć image Softusb2?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Instalacja E2")
            If nr_odp = MsgBoxResult.Yes Then

                Dim ip As String = ""
                Dim pyt As String
                ' GetDirectoryName turns the file URI in CodeBase into a string such as
                ' "file:\C:\App", and Mid from position 7 drops the six-character "file:\" prefix,
                ' leaving "C:\App". The local findfs binary is then read from its files subfolder.
                Dim userdir As String = Mid(System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase), 7)

                'wczytanie adresu IP wprowadzonego juz wczesniej przez uzytkownika
                If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing) Is Nothing Then
                    ip = ""
                Else
                    ip = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing)
                End If
                pyt = LANG.translate("Podaj adres IP tunera:", False)
                'od razu sprawdzenie adresu IP
                While functions.is_Kathrein_alive(ip) = False
                    ip = functions.answer(pyt, "Konfiguracja PKToolbox", "", "\b(?:\d{1,3}\.){3}\d{1,3}\b")
                    pyt = LANG.translate("Podano błędny adres IP. Spróbuj jeszcze raz, lub zostaw puste pole, aby wyjść z programu:", False) & vbNewLine
                    If ip = "127.0.0.1" Then
                        write_log(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), True, True)
                        MsgBox(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                        Exit Sub
                    End If
                End While

                'od razu sprawdzenie adresu IP
                write_log(LANG.translate("Sprawdzanie podanego adresu IP: ", False) & ip, True, True)
                ' The address is checked again and logged just before login, so a tuner that stops
                ' answering after the loop still aborts before any telnet session opens.
                If functions.is_Kathrein_alive(ip) = False Then
                    write_log(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), True, True)
                    MsgBox(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                    Exit Sub
                End If

                ' The IP is saved only after it has answered, so the next run of either handler
                ' starts with a working address.
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "IP", ip)

                'logowanie do Kathreina
                SCmini.wyswietl_status("Logowanie do tunera...", True)
                Dim tel As New MinimalisticTelnet.TelnetConnection(ip, 23)

                Dim l_status As String = tel.Login("root", "kathrein", 350)
                write_log(LANG.translate("Status podłączenia: ", False) & l_status, True, True)
                '
                Dim odpowiedz As String = ""

                ' mount_jest being True means the find-and-mount block must run. It becomes False
                ' when softusb2.sh is already visible under /tmp/configurator, that is, when the
                ' partition is already mounted there.
                Dim mount_jest As Boolean = True

                odpowiedz = functions.komenda_telnet("ls /tmp/configurator/softusb2", tel, 0, "")

                If InStr(odpowiedz, "softusb2.sh") > 0 Then
                    SCmini.wyswietl_status("Partycja jest już zamontowana...", True)
                    mount_jest = False
                End If

                'odkeszowanie partycji formatujacej
                If mount_jest = True Then

                    SCmini.wyswietl_status("Szukanie partycji UFS910...", True)

                    'UPLAD pliku, by znalezc partycje z SoftUSB2
                    Dim sukces As Boolean = functions.upload_file_2_kathrein("ftp://" & ip & "/%2ftmp/findfs", userdir & "\files\findfs", "root", "kathrein")
                    If sukces = False Then
                        write_log(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), True, True)
                        MsgBox(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                        tel.logout()
                        Exit Sub
                    End If

                    'ustawienie uprawnien na plik
                    functions.komenda_telnet("chmod 755 /tmp/findfs", tel, 0, "")

                    odpowiedz = functions.komenda_telnet("/tmp/findfs LABEL=UFS910", tel, 0, "")

                    Dim sciezka As String
                    ' InStr returns a position, and any nonzero position counts as True here. The
                    ' device name runs from the first "/dev/sd" up to the next line feed, and
                    ' stray CR/LF and spaces are stripped. For example, "...\r\n/dev/sda1\r\n"
                    ' yields "/dev/sda1".
                    If InStr(odpowiedz, "/dev/sd") Then
                        sciezka = Mid(odpowiedz, InStr(odpowiedz, "/dev/sd"))
                        sciezka = Mid(sciezka, 1, InStr(sciezka, vbLf) - 1)
                        sciezka = Replace(sciezka, vbCr, "")
                        sciezka = Replace(sciezka, vbLf, "")
                        sciezka = Trim(sciezka)
                        write_log(LANG.translate("Partycja UFS910 znaleziona na urządzeniu ", False) & sciezka, True, True)
                    Else
                        write_log(LANG.translate("Partycja UFS910 nie znaleziona. Kończę pracę...", False), True, True)
                        MsgBox(LANG.translate("Partycja z SoftUSB2 nie znaleziona. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                        tel.logout()
                        Exit Sub
                    End If

                    odpowiedz = functions.komenda_telnet("rm -f /tmp/findfs", tel, 0, "")

                    SCmini.wyswietl_status("Montowanie partycji...", True)

                    ' mkdir may report that the directory exists; its reply is not checked, and
                    ' the ls of /tmp/configurator below is the real test of the mount.
                    odpowiedz = functions.komenda_telnet("mkdir /tmp/configurator", tel, 0, "")
                    ' The mount type follows the earlier answer: vfat for FAT, ext3 otherwise.
                    If fat = True Then
                        odpowiedz = functions.komenda_telnet("mount " & sciezka & " /tmp/configurator -t vfat", tel, 0, "")
                    Else
                        odpowiedz = functions.komenda_telnet("mount " & sciezka & " /tmp/configurator -t ext3", tel, 0, "")
                    End If

                End If

                odpowiedz = functions.komenda_telnet("ls /tmp/configurator", tel, 0, "")
                ' Whether the mount worked is judged only by an "images" entry in the listing. If
                ' it is missing, the session is closed before any upload.
                If InStr(odpowiedz, "images") < 1 Then
                    translated_msgbox("Błąd montowania urządzenia. Kończę pracę...", MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                    tel.logout()
                    Exit Sub
                End If

                SCmini.wyswietl_status("Nagrywanie E2 mod WELVIZO", True)
                'wywolanie rozpakowania obrazu
                Dim sciezka_plik As String = functions.image_2_upload()
                If LCase(sciezka_plik) = "false" Then
                    tel.logout()
                    Exit Sub
                End If

                ' The archive always lands as archives/tmp.tar.gz on the mounted partition; the
                ' mkimage call below and the cleanup both rely on that fixed name.
                Dim is_uploaded As Boolean = functions.upload_with_progress("ftp://" & ip & "/%2ftmp/configurator/archives/tmp.tar.gz", sciezka_plik, "root", "kathrein")
                If is_uploaded = False Then
                    write_log(LANG.translate("Nieudany uplad pliku tar.gz. Kończę pracę...", False), True, True)
                    MsgBox(LANG.translate("Nieudany uplad pliku tar.gz. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                    tel.logout()
                    Exit Sub
                End If

                ' sync flushes the uploaded archive to the partition before the script reads it.
                functions.komenda_telnet("sync", tel, 0, "")

                ' An empty name, including Cancel, falls back to the default shown in the box.
                Dim nazwa_image As String = InputBox("Podaj nazwę tworzonego image:", SCmini.tytul_aplikacji, "E2_mod_WELVIZO")
                If nazwa_image = "" Then
                    nazwa_image = "E2_mod_WELVIZO"
                End If

                ' The size in MB falls back to 256 when it is empty or not numeric. For example,
                ' "abc" becomes "256", while "512" passes through unchanged.
                Dim wielkosc_image As String = InputBox("Podaj wielkość tworzonego image w MB:", SCmini.tytul_aplikacji, "256")
                If wielkosc_image = "" Then
                    wielkosc_image = "256"
                End If
                If Not IsNumeric(wielkosc_image) Then
                    wielkosc_image = "256"
                End If

                SCmini.wyswietl_status("Tworzenie image softusb2...", True)
                ' softusb2.sh is run by a relative path, so this cd must come first in the same
                ' telnet session. Its ../archives and ../images arguments resolve against this
                ' directory.
                odpowiedz = functions.komenda_telnet("cd /tmp/configurator/softusb2", tel, 0, "")
                ' The image name is wrapped in single quotes for the shell, and each embedded
                ' quote becomes '\''. So a'b is passed as 'a'\''b', and the name stays one
                ' argument.
                odpowiedz = functions.komenda_telnet("./softusb2.sh mkimage ../archives/tmp.tar.gz '../images/" & Replace(nazwa_image, "'", "'\''") & "' " & wielkosc_image, tel, 180, "Tworzę image")

                'kasowanie uploadu archiwum bootdir
                odpowiedz = functions.komenda_telnet("rm -f /tmp/configurator/archives/tmp.tar.gz", tel, 0, "")

                'wylogowanie
                tel.logout()

                SCmini.wyswietl_status("Image softusb2 utworzone.", True)

            End If
        End If


    End Sub

    Private Sub adv_form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The dialog keeps its own X position and is placed 10 pixels above the top edge of the
        ' main form.
        Me.SetDesktopLocation(Me.DesktopLocation.X, SCmini.DesktopLocation.Y - 10)
    End Sub

    Private Sub Button_narzędzia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_telnet.Click
        FormMTC.ShowDialog()
    End Sub

    Private Sub Buttonkopia_partycji_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim odp As MsgBoxResult = MsgBox("Czy chcesz zrobić backup całego pen-a z instalacją SoftUSB2?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Instalacja E2")
        If odp = MsgBoxResult.Yes Then

            Dim ip As String = ""
            Dim pyt As String
            Dim userdir As String = Mid(System.IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase), 7)
            'wczytanie adresu IP wprowadzonego juz wczesniej przez uzytkownika
            If My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing) Is Nothing Then
                ip = ""
            Else
                ip = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing)
            End If
            pyt = LANG.translate("Podaj adres IP tunera:", False)
            'od razu sprawdzenie adresu IP
            While functions.is_Kathrein_alive(ip) = False
                ip = functions.answer(pyt, "Konfiguracja PKToolbox", "", "\b(?:\d{1,3}\.){3}\d{1,3}\b")
                pyt = LANG.translate("Podano błędny adres IP. Spróbuj jeszcze raz, lub zostaw puste pole, aby wyjść z programu:", False) & vbNewLine
                If ip = "127.0.0.1" Then
                    write_log(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), True, True)
                    MsgBox(LANG.translate("Adres IP nie podany, przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                    Exit Sub
                End If
            End While

            'od razu sprawdzenie adresu IP
            write_log(LANG.translate("Sprawdzanie podanego adresu IP: ", False) & ip, True, True)
            If functions.is_Kathrein_alive(ip) = False Then
                write_log(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), True, True)
                MsgBox(LANG.translate("Adres IP niepoprawny lub tuner jest zawieszony. Przerywam pracę!!!", False), MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                Exit Sub

            End If

            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\SCmini", "IP", ip)

            'logowanie do Kathreina
            SCmini.wyswietl_status("Logowanie do tunera...", True)
            Dim tel As New MinimalisticTelnet.TelnetConnection(ip, 23)

            Dim l_status As String = tel.Login("root", "kathrein", 350)
            write_log(LANG.translate("Status podłączenia: ", False) & l_status, True, True)
            '
            Dim odpowiedz As String = ""

            ' Same mount detection as the unpack handler: True means the partition still has to be
            ' found and mounted.
            Dim mount_jest As Boolean = True

            odpowiedz = functions.komenda_telnet("ls /tmp/configurator/softusb2", tel, 0, "")

            If InStr(odpowiedz, "softusb2.sh") > 0 Then
                SCmini.wyswietl_status("Partycja jest już zamontowana...", True)
                mount_jest = False
            End If

            'odkeszowanie partycji formatujacej
            If mount_jest = True Then

                SCmini.wyswietl_status("Szukanie partycji UFS910...", True)

                'UPLAD pliku, by znalezc partycje z SoftUSB2
                Dim sukces As Boolean = functions.upload_file_2_kathrein("ftp://" & ip & "/%2ftmp/findfs", userdir & "\files\findfs", "root", "kathrein")
                If sukces = False Then
                    write_log(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), True, True)
                    MsgBox(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                    tel.logout()
                    Exit Sub
                End If

                'ustawienie uprawnien na plik
                functions.komenda_telnet("chmod 755 /tmp/findfs", tel, 0, "")

                odpowiedz = functions.komenda_telnet("/tmp/findfs LABEL=UFS910", tel, 0, "")

                Dim sciezka As String
                If InStr(odpowiedz, "/dev/sd") Then
                    sciezka = Mid(odpowiedz, InStr(odpowiedz, "/dev/sd"))
                    sciezka = Mid(sciezka, 1, InStr(sciezka, vbLf) - 1)
                    sciezka = Replace(sciezka, vbCr, "")
                    sciezka = Replace(sciezka, vbLf, "")
                    sciezka = Trim(sciezka)
                    write_log(LANG.translate("Partycja UFS910 znaleziona na urządzeniu ", False) & sciezka, True, True)
                Else
                    write_log(LANG.translate("Partycja UFS910 nie znaleziona. Kończę pracę...", False), True, True)
                    MsgBox(LANG.translate("Partycja z SoftUSB2 nie znaleziona. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                    tel.logout()
                    Exit Sub
                End If

                odpowiedz = functions.komenda_telnet("rm -f /tmp/findfs", tel, 0, "")

                SCmini.wyswietl_status("Montowanie partycji...", True)

                odpowiedz = functions.komenda_telnet("mkdir /tmp/configurator", tel, 0, "")
                ' Unlike the unpack handler, this mount always uses ext3, because no filesystem
                ' question is asked here.
                odpowiedz = functions.komenda_telnet("mount " & sciezka & " /tmp/configurator -t ext3", tel, 0, "")

            End If

            odpowiedz = functions.komenda_telnet("ls /tmp/configurator", tel, 0, "")
            If InStr(odpowiedz, "images") < 1 Then
                translated_msgbox("Błąd montowania urządzenia. Kończę pracę...", MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
                tel.logout()
                Exit Sub
            End If

            SCmini.wyswietl_status("Backup partycji...", True)
            ' The archive is written under /tmp on the tuner itself, outside the mounted
            ' partition, so it is not part of its own contents. -C makes the archive paths
            ' relative to the mount point.
            odpowiedz = functions.komenda_telnet("tar -czf /tmp/partition_backup.tar.gz -C /tmp/configurator .", tel, 0, "")
            tel.logout()
            MsgBox("teraz download do komputera")

        Else
            MsgBox("odsyzkiwanie")
        End If

    End Sub


End Class
