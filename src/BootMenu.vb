''' <summary>
''' Boot menu manager: shows the stick's softusb2.sh settings and writes a boot entry for an image
''' chosen from the stick's file list (adv_filelist).
''' </summary>
Public Class BootMenu

    ''' <summary>
    ''' The path adv_filelist hands back on OK, e.g. "/images/E2_mod_WELVIZO.image".
    ''' </summary>
    Public temporary_txt As String = ""

    Private Sub BootMenu_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        zamontuj_UFS910(False)
        TextBoxsoftusb2.Text = komendy_telnet("cd /tmp/configurator/softusb2", "./softusb2.sh status")
    End Sub

    Private Sub Button_wybierz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_wybierz.Click
        If adv_filelist.ShowDialog() = System.Windows.Forms.DialogResult.OK Then TextBoxobraz.Text = temporary_txt
    End Sub

    ''' <summary>
    ''' A folder under /images boots as a partdir entry, as update.vb writes entry 2; NAME.part or
    ''' NAME.uImage boots as a softusb entry, as the FAT install writes it.
    ''' </summary>
    Private Sub Button_zapisz_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_zapisz.Click
        Dim nazwa As String = Mid(temporary_txt, Len("/images/") + 1)
        If InStr(temporary_txt, "/images/") <> 1 Or nazwa = "" Or InStr(nazwa, "/") > 0 Then
            MsgBox("Wybierz katalog lub plik .part/.uImage z /images", MsgBoxStyle.Exclamation, SCmini.tytul_aplikacji)
            Exit Sub
        End If
        Dim wpis As String = "./softusb2.sh set image " & NumericUpDownpozycja.Value & " " & quote_sh(TextBoxetykieta.Text) & " e2 "
        If nazwa.EndsWith(".part") Or nazwa.EndsWith(".uImage") Then
            wpis &= "softusb " & quote_sh("../images/" & IO.Path.GetFileNameWithoutExtension(nazwa))
        Else
            wpis &= "partdir " & quote_sh("/images/" & nazwa) & " UFS910"
        End If
        write_log("Zapis pozycji BootMENU: " & wpis, True, True)
        TextBoxsoftusb2.Text = komendy_telnet("cd /tmp/configurator/softusb2", wpis, "./softusb2.sh status")
    End Sub

    ''' <summary>
    ''' Mounts the stick's UFS910 partition on /tmp/configurator of the receiver whose address
    ''' HKCU\SCmini "IP" holds, with the steps of adv_form's image task: ext3, or vfat when fat is
    ''' True. A listing that shows softusb2.sh means it is mounted already.
    ''' </summary>
    Public Sub zamontuj_UFS910(ByVal fat As Boolean)
        Dim ip As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing)
        pokaz_status("Logowanie do tunera...")
        Dim tel As New MinimalisticTelnet.TelnetConnection(ip, 23)
        write_log(LANG.translate("Status podłączenia: ", False) & tel.Login("root", "kathrein", 350), True, True)

        If InStr(komenda_telnet("ls /tmp/configurator/softusb2", tel, 0, ""), "softusb2.sh") > 0 Then
            pokaz_status("Partycja jest już zamontowana...")
        Else
            pokaz_status("Szukanie partycji UFS910...")
            If upload_file_2_kathrein("ftp://" & ip & "/%2ftmp/findfs", SCmini.appPath & "\files\findfs", "root", "kathrein") = False Then
                pokaz_status("Nieudany uplad pliku findfs. Kończę pracę...")
                MsgBox(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                tel.logout()
                Exit Sub
            End If
            komenda_telnet("chmod 755 /tmp/findfs", tel, 0, "")
            Dim sciezka As String = komenda_telnet("/tmp/findfs LABEL=UFS910", tel, 0, "")
            komenda_telnet("rm -f /tmp/findfs", tel, 0, "")
            If InStr(sciezka, "/dev/sd") < 1 Then
                pokaz_status("Partycja UFS910 nie znaleziona. Kończę pracę...")
                MsgBox(LANG.translate("Partycja z SoftUSB2 nie znaleziona. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                tel.logout()
                Exit Sub
            End If
            ' The device runs from "/dev/sd" to the line end, e.g. "/dev/sda1".
            sciezka = Mid(sciezka, InStr(sciezka, "/dev/sd"))
            sciezka = Trim(Replace(Mid(sciezka, 1, InStr(sciezka, vbLf) - 1), vbCr, ""))
            pokaz_status("Montowanie partycji...")
            komenda_telnet("mkdir /tmp/configurator", tel, 0, "")
            komenda_telnet("mount " & sciezka & " /tmp/configurator -t " & If(fat, "vfat", "ext3"), tel, 0, "")
        End If
        tel.logout()
    End Sub

    Private Sub pokaz_status(ByVal tekst As String)
        status.Text = LANG.translate(tekst, False)
        Me.Refresh()
        write_log(status.Text, True, True)
    End Sub

End Class
