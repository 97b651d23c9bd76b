''' <summary>
''' Lists backup, archive and image files from the receiver's /tmp/configurator over telnet, plus
''' backup folders beside the application on the PC, tagging each entry with "&lt;UFS910&gt;" or
''' "&lt;PC&gt;" so later handlers know where it lives. Load sets the OK button to "Restore" when
''' adv_backup_restore is visible, and the listing then runs on Shown. The OK handler branches on
''' that button text: it either hands the selected receiver path back through BootMenu.temporary_txt
''' or restores the chosen backup on the receiver. Delete removes the selected entry on whichever
''' side its tag names and then relists.
''' </summary>
Public Class adv_filelist
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        If OK_Button.Text = "OK" Then
            ' Stripping the tag leaves a path relative to /tmp/configurator, e.g.
            ' "<UFS910>/images/a.img" becomes "/images/a.img", for the caller to read after the
            ' dialog closes.
            BootMenu.temporary_txt = Replace(ListBoxcleainingitems.SelectedItem, "<UFS910>", "")
            BootMenu.status.Text = ""
        End If

        If OK_Button.Text = "Restore" Then
            ' InStr returns a position, so any match counts as True; entries without the tag are
            ' taken to be PC folders.
            If InStr(ListBoxcleainingitems.SelectedItem, "UFS910") Then
                If InStr(ListBoxcleainingitems.SelectedItem, ".sh") < 1 Then
                    MsgBox(" Wybierz skrypt sh!")
                    Exit Sub
                End If
                ' The relative path is appended to /tmp/configurator, so the selected script runs
                ' in place on the receiver.
                komendy_telnet("sh " & quote_sh("/tmp/configurator" & Replace(ListBoxcleainingitems.SelectedItem, "<UFS910>", "")))
                MsgBox("Przywracanie ustawień E2 zakończone.", MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)

            Else
                ' The "<PC>" folder's archive goes up into the stick's backup folder and is
                ' unpacked there as the backup's script would.
                Dim archiwum As String = IO.Directory.GetFiles(Replace(ListBoxcleainingitems.SelectedItem, "<PC>", SCmini.appPath), "*.tar.gz")(0)
                ' Mid(cel, 2) drops the leading slash and "%2f" stands in for it, so the FTP path
                ' is absolute: "/tmp/configurator/backup/a.tar.gz" is sent as
                ' "/%2ftmp/configurator/backup/a.tar.gz".
                Dim cel As String = "/tmp/configurator/backup/" & IO.Path.GetFileName(archiwum)
                komendy_telnet("mkdir /tmp/configurator/backup")
                ' On a failed upload the dialog stays open with no DialogResult, and the unpack
                ' step never runs.
                If Not upload_file_2_kathrein("ftp://" & My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing) & "/%2f" & Mid(cel, 2), archiwum, "root", "kathrein") Then
                    MsgBox("Nieudany uplad kopii ustawień E2. Kończę pracę...", MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                    Exit Sub
                End If
                ' The unpack command comes from adv_backup_restore and is run on the receiver over
                ' telnet.
                komendy_telnet(adv_backup_restore.rozpakuj_kopie(cel))
                MsgBox("Przywracanie ustawień E2 zakończone.", MsgBoxStyle.OkOnly, SCmini.tytul_aplikacji)

            End If
        End If
        Me.DialogResult = System.Windows.Forms.DialogResult.OK

        Me.Close()

    End Sub
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        BootMenu.temporary_txt = ""
        BootMenu.status.Text = ""
        Me.Close()
    End Sub

    Private Sub adv_filelist_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        list_files()

    End Sub

    Private Sub Buttondeletefiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Buttondelete.Click
        Dim ip As String
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If InStr(ListBoxcleainingitems.SelectedItem, "<UFS910>") Then

            ' Called before the telnet login, as in list_files.
            BootMenu.zamontuj_UFS910(False)
            ip = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing)


            Dim objTelnet As New MinimalisticTelnet.TelnetConnection(ip, 23)
            Dim LoginResponse As String
            LoginResponse = objTelnet.Login("root", "<password>", 350)
            Dim readinfo As String = ""
            ' Each single quote in the name becomes '\'' so the whole path stays one shell word
            ' inside the quotes.
            readinfo = komenda_telnet("rm -fr '/tmp/configurator/" & Replace(Replace(ListBoxcleainingitems.SelectedItem, "<UFS910>", ""), "'", "'\''") & "'", objTelnet, 0, "")
            objTelnet.logout()


        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If InStr(ListBoxcleainingitems.SelectedItem, "<PC>") Then

            ' GetDirectoryName turns the CodeBase URI into a path that still starts with the
            ' six-character scheme prefix, which Mid drops to leave a plain local folder.
            Dim pc_path As String = Mid(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase), 7)
            Dim folder_to_delete As String = Replace(ListBoxcleainingitems.SelectedItem, "<PC>", pc_path)


            MsgBox(folder_to_delete)

            ' Removes the folder and everything in it; no undo.
            My.Computer.FileSystem.DeleteDirectory(folder_to_delete, FileIO.DeleteDirectoryOption.DeleteAllContents)


        End If
        ' Relists so a deleted entry disappears from the box.
        list_files()
    End Sub
    Private Sub list_files()
        ' Entries are rebuilt from scratch on every call, so repeated calls do not duplicate them.
        ListBoxcleainingitems.Items.Clear()
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''


        BootMenu.zamontuj_UFS910(False)
        Dim ip As String
        ip = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing)

        Dim objTelnet As New MinimalisticTelnet.TelnetConnection(ip, 23)
        Dim LoginResponse As String
        LoginResponse = objTelnet.Login("root", "<password>", 350)
        write_log(translate("Status podłączenia: ", False) & LoginResponse, True, True)
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim nazwy() As String
        Dim temp_readinfo As String
        Dim i As Integer
        BootMenu.status.Text = "Pobieram listę plików..."
        Me.Refresh()
        write_log("Pobieram listę plików...", True, True)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If BootMenu.Visible = True Then
            '''''' plugiiny

            temp_readinfo = komenda_telnet("ls -1 /tmp/configurator/", objTelnet, 0, "")
            ' Split keeps the first and last pieces of the telnet output out of the list: with
            ' five pieces, only indices 1 to 3 are added.
            nazwy = Split(temp_readinfo, vbNewLine, , CompareMethod.Binary)
            For i = 1 To nazwy.Length - 2
                ListBoxcleainingitems.Items.Add("<UFS910>" & "/" & nazwy(i))
            Next

            temp_readinfo = komenda_telnet("ls -1 /tmp/configurator/archives", objTelnet, 0, "")
            nazwy = Split(temp_readinfo, vbNewLine, , CompareMethod.Binary)
            For i = 1 To nazwy.Length - 2
                ListBoxcleainingitems.Items.Add("<UFS910>" & "/archives/" & nazwy(i))
            Next

            temp_readinfo = komenda_telnet("ls -1 /tmp/configurator/images", objTelnet, 0, "")
            nazwy = Split(temp_readinfo, vbNewLine, , CompareMethod.Binary)
            For i = 1 To nazwy.Length - 2
                ListBoxcleainingitems.Items.Add("<UFS910>" & "/images/" & nazwy(i))
            Next

            ''''''''''''''''''''''''
        End If
        ''''''''''' backup na pc
        If adv_backup_restore.Visible = True Then

            ' The receiver's backup folder is listed only in restore mode, next to the PC backups.
            temp_readinfo = komenda_telnet("ls -1 /tmp/configurator/backup/", objTelnet, 0, "")
            nazwy = Split(temp_readinfo, vbNewLine, , CompareMethod.Binary)

            For i = 1 To nazwy.Length - 2
                ListBoxcleainingitems.Items.Add("<UFS910>" & "/backup/" & nazwy(i))
            Next


            'Lista plikow na pc

            '''''''''''''
            ' # lista folderow w pc
            '
            ''''''''''''''""

            Dim pc_path As String = Mid(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().GetName().CodeBase), 7)

            Dim di As New IO.DirectoryInfo(pc_path)
            Dim diar1 As IO.DirectoryInfo() = di.GetDirectories()
            Dim dra As IO.DirectoryInfo

            For Each dra In diar1
                ' Any subfolder whose name contains "backup" is offered, tagged "<PC>" so the
                ' handlers swap the tag for the application folder.
                If InStr(dra.Name, "backup") Then
                    ListBoxcleainingitems.Items.Add("<PC>" & "\" & dra.Name)
                End If
            Next
            ''''''''''''''
            ' # koniec listy folderow w pc
            '''''''''''''''""
        End If
        ''''''''''''''''''''''''''

        BootMenu.status.Text = "Koniec"
        Me.Refresh()

        ' One telnet session serves every listing and is closed only here.
        objTelnet.logout()
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    End Sub

    Private Sub adv_filelist_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Must run before Shown so the OK handler sees "Restore" when the user confirms.
        If adv_backup_restore.Visible = True Then
            OK_Button.Text = "Restore"
        End If

    End Sub

End Class
