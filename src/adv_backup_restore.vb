''' <summary>
''' Backup and restore of the E2 settings (etc/enigma2 of the unpacked image), kept on the stick in
''' /backup and on the PC in a backup_STAMP folder beside the program. Restore picks a copy in
''' adv_filelist, which comes up in Restore mode while this dialog is visible.
''' </summary>
Public Class adv_backup_restore

    Private Const folder_obrazu As String = "/tmp/configurator/images/E2_mod_WELVIZO.image"

    ''' <summary>
    ''' The line that unpacks a settings archive back into the image folder: the backup's .sh holds
    ''' it, and a restore from the PC runs it.
    ''' </summary>
    Public Function rozpakuj_kopie(ByVal archiwum As String) As String
        Return "tar -xzf " & quote_sh(archiwum) & " -C " & folder_obrazu
    End Function

    Private Sub Button_kopia_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_kopia.Click
        BootMenu.zamontuj_UFS910(False)
        Dim stamp As String = Format(Now, "yyyyMMdd_HHmmss")
        Dim archiwum As String = "/tmp/configurator/backup/e2_" & stamp & ".tar.gz"

        SCmini.wyswietl_status("Kopia ustawień E2...", True)
        komendy_telnet("mkdir /tmp/configurator/backup", _
            "tar -czf " & archiwum & " -C " & folder_obrazu & " etc/enigma2", _
            "echo " & quote_sh(rozpakuj_kopie(archiwum)) & " > /tmp/configurator/backup/e2_" & stamp & ".sh", _
            "sync")

        SCmini.wyswietl_status("Kopia ustawień E2 na PC...", True)
        Dim folder As String = SCmini.appPath & "\backup_" & stamp
        My.Computer.FileSystem.CreateDirectory(folder)
        If download_file_from_kathrein("ftp://" & My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing) & "/%2f" & Mid(archiwum, 2), folder & "\e2_" & stamp & ".tar.gz") Then
            write_log("Kopia ustawień E2 zakończona: " & archiwum, True, True)
            MsgBox("Kopia ustawień E2 zakończona.", MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)
        Else
            write_log("Nieudany download kopii ustawień E2. Kończę pracę...", True, True)
            MsgBox("Nieudany download kopii ustawień E2. Kończę pracę...", MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
        End If
    End Sub

    Private Sub Button_przywracanie_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_przywracanie.Click
        adv_filelist.ShowDialog()
    End Sub

End Class
