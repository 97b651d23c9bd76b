' Provides a telnet console to the device whose IP address is read from the registry. One
' TelnetConnection is built with the form, logs in on load and is shared by every handler. Typed
' or list-picked commands are written to it, and each reply is appended to the response box, with
' the last command recalled by the Up key. Another handler uploads a findfs helper over FTP,
' mounts the partition labelled UFS910 if the softusb2 script is not already reachable, and runs
' that script to set the address, mask and gateway.
Imports Softusb2_lite.MinimalisticTelnet
Imports System.IO
Imports System.Reflection

Public Class FormMTC

    Public formmtc_ip As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "IP", Nothing)
    ''' <summary>
    ''' Drops the first six characters of the directory that GetDirectoryName returns for the
    ''' CodeBase URI, which still carries its scheme prefix, leaving a plain local folder for the
    ''' upload source path.
    ''' </summary>
    Private sciezka As String = Mid(Path.GetDirectoryName(Assembly.GetExecutingAssembly.GetName().CodeBase), 7)
    ''' <summary>
    ''' Field initializers run in declaration order, so formmtc_ip has already been read from the
    ''' registry when the connection on port 23 is built.
    ''' </summary>
    Private telnetclient As New TelnetConnection(formmtc_ip, 23)
    Private lastcommand As String

    Private Sub FormMTC_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' KeyData includes modifiers, so Up with Shift gives "UP, SHIFT" and does not recall the
        ' command.
        Dim strProp As String = e.KeyData.ToString.ToUpper
        Select Case strProp
            Case "UP"
                TextBoxMTCcommand.Text = lastcommand
        End Select
    End Sub
    Private Sub FormMTC_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim tresc As String
        ' The banner or reply from the login is shown as the first response text.
        tresc = telnetclient.Login("root", "<password>", 150)
        TextBoxmtcresponse.Text = tresc
        Dim commandsurl As String = SCmini.appPath & "\files\commands.mtc"
        If System.IO.File.Exists(commandsurl) Then
            Dim reader As New StreamReader(commandsurl)
            ' Each line of commands.mtc becomes one list entry, and the file is read until Peek
            ' reports no more characters. If the file is missing, the list stays empty.
            Do While reader.Peek <> -1
                ListBoxcommands.Items.Add(reader.ReadLine())
            Loop
            reader.Close()
        End If
    End Sub

    Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
        If telnetclient.IsConnected Then
            ' Commands of one character are still sent but do not replace the recalled command.
            If TextBoxMTCcommand.Text.Length > 1 Then
                lastcommand = TextBoxMTCcommand.Text
            End If
            telnetclient.WriteLine(TextBoxMTCcommand.Text)
            ' The reply is appended, so the box keeps the whole session.
            TextBoxmtcresponse.Text &= telnetclient.Read
            TextBoxMTCcommand.Text = ""
            TextBoxmtcresponse.SelectionStart = TextBoxmtcresponse.TextLength
            TextBoxmtcresponse.ScrollToCaret()
            TextBoxMTCcommand.Focus()
            ' Clearing the selection lets the same list entry be picked again and raise
            ' SelectedIndexChanged.
            ListBoxcommands.SelectedIndex = -1
        Else ' Connection with the server has closed.
            Me.Close()
        End If
    End Sub
    Private Sub TextBoxMTCcommand_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBoxMTCcommand.KeyPress
        ' ChrW(Keys.Enter) is the carriage-return character. The send steps here match those in
        ' ButtonOK_Click.
        If TextBoxMTCcommand.Focused And e.KeyChar = ChrW(Keys.Enter) Then
            If TextBoxMTCcommand.Text.Length > 1 Then
                lastcommand = TextBoxMTCcommand.Text
            End If
            ' Marking the key handled keeps the Enter character out of the text box.
            e.Handled = True
            telnetclient.WriteLine(TextBoxMTCcommand.Text)
            TextBoxmtcresponse.Text &= telnetclient.Read
            TextBoxMTCcommand.Text = ""
            TextBoxmtcresponse.SelectionStart = TextBoxmtcresponse.TextLength
            TextBoxmtcresponse.ScrollToCaret()
            TextBoxMTCcommand.Focus()
            ListBoxcommands.SelectedIndex = -1
        End If
    End Sub
    Private Sub Buttonexitmtc_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Buttonexitmtc.Click
        ' logout sends "exit", waits for it to go out and closes the connection.
        telnetclient.logout()
        Me.Close()
        Me.Dispose()
    End Sub
    Private Sub ListBoxcommands_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBoxcommands.SelectedIndexChanged
        ' Entries have the form "label>>command". For "List>>ls -l", InStr gives 5, so Mid starts
        ' at 7 and yields "ls -l". An entry without ">>" gives InStr 0, and only its first
        ' character is dropped.
        TextBoxMTCcommand.Text = Mid(ListBoxcommands.SelectedItem, InStr(ListBoxcommands.SelectedItem, ">>") + 2)
        ' The "<ipaddress>" placeholder in a stored command is replaced with the device's address.
        TextBoxMTCcommand.Text = Replace(TextBoxMTCcommand.Text, "<ipaddress>", formmtc_ip)
    End Sub
    Private Sub Button_standby_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_standby.Click
        telnetclient.WriteLine("/data/bin/irsend SEND_RELAY '000000002290000c 00 STAND_BY' RC660")
    End Sub
    Private Sub Button_config_sieci_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_config_sieci.Click
        Dim ret As MsgBoxResult = MsgBox("Ta opcja działa jedynie na sofcie uruchomionym z flash-a!!!" & vbCrLf & "Chcesz kontunuować?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical Or MsgBoxStyle.Question)
        If ret = vbNo Then Exit Sub
        MsgBox("Upewnij się, że tuner jest w trybie standby i naciśnij OK")
        ' ret is reused here: this answer picks the filesystem type passed to mount further down.
        ret = MsgBox("Czy korzystasz z EXT3?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question)
        Dim my_ip As String = formmtc_ip
        Dim my_gw As String = InputBox("Podaj poprawną bramę:", "Rekonfiguracja sieci SoftUSB2")
        Dim my_nm As String = InputBox("Podaj maskę sieci:", "Rekonfiguracja sieci SoftUSB2", "255.255.255.0")
        Dim parsedAddress As System.Net.IPAddress = Nothing
        ' parsedAddress is overwritten by each check. Only whether all three addresses parse
        ' matters.
        If Not System.Net.IPAddress.TryParse(my_ip, parsedAddress) OrElse Not System.Net.IPAddress.TryParse(my_gw, parsedAddress) OrElse Not System.Net.IPAddress.TryParse(my_nm, parsedAddress) Then
            MsgBox("Niepoprawny adres sieciowy. Kończę pracę...", MsgBoxStyle.Critical)
            Exit Sub
        End If
        If telnetclient.IsConnected() Then

            Dim resp As String
            telnetclient.WriteLine("ls /tmp/configurator/softusb2")
            resp = telnetclient.Read()
            TextBoxmtcresponse.Text &= resp
            ' If the script is already listed, the partition counts as mounted and the upload and
            ' mount steps are skipped.
            If InStr(resp, "softusb2.sh") > 0 Then
                TextBoxmtcresponse.Text &= vbNewLine & "Partycja jest już zamontowana..." & vbNewLine
            Else
                TextBoxmtcresponse.Text &= vbNewLine & "Szukanie partycji UFS910..."
                TextBoxmtcresponse.Text &= vbNewLine & "Nagrywam program findfs...."
                ' DoEvents repaints the response box before the blocking FTP upload.
                Application.DoEvents()
                ' %2f encodes a slash, so the FTP path starts at the filesystem root instead of
                ' the login directory.
                Dim is_uploaded As Boolean = upload_file_2_kathrein("ftp://" & my_ip & "/%2ftmp/findfs", sciezka & "\files\findfs", "root", "<password>")
                If is_uploaded = False Then
                    write_log(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), True, True)
                    MsgBox(LANG.translate("Nieudany uplad pliku findfs. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                    Exit Sub
                End If
                telnetclient.WriteLine("chmod 755 /tmp/findfs")
                resp = telnetclient.Read() & vbNewLine
                TextBoxmtcresponse.Text &= resp
                telnetclient.WriteLine("/tmp/findfs LABEL=UFS910")
                ' The three-second pause gives findfs time to print before the reply is read.
                Threading.Thread.Sleep(3000)
                resp = telnetclient.Read()
                TextBoxmtcresponse.Text &= resp & vbNewLine
                Application.DoEvents()

                Dim dysk As String
                If InStr(resp, "/dev/sd") Then
                    ' For a reply "...\r\n/dev/sda1\r\n# ", the text from "/dev/sd" is cut before
                    ' the next LF, giving "/dev/sda1\r". The CR is then removed, leaving
                    ' "/dev/sda1".
                    dysk = Mid(resp, InStr(resp, "/dev/sd"))
                    dysk = Mid(dysk, 1, InStr(dysk, vbLf) - 1)
                    dysk = Replace(dysk, vbCr, "")
                    dysk = Replace(dysk, vbLf, "")
                    dysk = Trim(dysk)
                    TextBoxmtcresponse.Text &= "Partycja UFS910 znaleziona na urządzeniu " & dysk & vbCrLf
                    Application.DoEvents()
                Else
                    MsgBox(LANG.translate("Partycja z SoftUSB2 nie znaleziona. Kończę pracę...", False), MsgBoxStyle.Critical, SCmini.tytul_aplikacji)
                    Application.DoEvents()
                    Exit Sub
                End If

                telnetclient.WriteLine("mkdir /tmp/configurator")
                TextBoxmtcresponse.Text &= telnetclient.Read()
                Application.DoEvents()
                ' A No answer to the EXT3 question mounts the partition as vfat. A Yes answer
                ' mounts it as ext3.
                If ret = MsgBoxResult.No Then
                    telnetclient.WriteLine("mount " & dysk & " /tmp/configurator -t vfat")
                Else
                    telnetclient.WriteLine("mount " & dysk & " /tmp/configurator -t ext3")
                End If
            End If

            ' This reads the mount reply, or any pending output when the mount step was skipped.
            TextBoxmtcresponse.Text &= telnetclient.Read()
            telnetclient.WriteLine("cd /tmp/configurator/softusb2")
            TextBoxmtcresponse.Text &= telnetclient.Read()
            Application.DoEvents()
            ' The script gets the address, then the mask, then the gateway twice, and the
            ' ten-second wait lets it finish before its output is read.
            telnetclient.WriteLine("./softusb2.sh set net " & my_ip & " " & my_nm & " " & my_gw & " " & my_gw)
            Threading.Thread.Sleep(10000)
            TextBoxmtcresponse.Text &= telnetclient.Read()
            TextBoxmtcresponse.SelectionStart = TextBoxmtcresponse.TextLength
            TextBoxmtcresponse.ScrollToCaret()
            TextBoxMTCcommand.Focus()
            Application.DoEvents()


        Else ' Connection with the server has closed.
            Me.Close()
        End If
    End Sub

End Class
