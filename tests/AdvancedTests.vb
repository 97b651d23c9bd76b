Imports System.Reflection

''' <summary>The jobs of "Opcje zaawansowane" (adv_form), run as a user runs them against the stand-in receiver.</summary>
Public Class AdvancedTests

    ''' <summary>
    ''' receiver.Installed is given these lines, and the unpack test expects softusb2.conf to hold
    ''' exactly these lines afterwards, so an unpack that touched the boot entries fails there.
    ''' </summary>
    Private Shared ReadOnly AfterExt3Install As String() = {"install 2nd", "device usb ext UFS910", "image 2 'WELVIZO E2-4321' e2 partdir /images/E2_mod_WELVIZO.image UFS910", "lastboot 2"}

    Private Shared Function Installed(running As Boolean, ParamArray files() As String) As Receiver
        App.Registry("IP", "127.0.0.2", "Wersja", " v. 0.7", "EXT3", "EXT3")
        ' The string is shaped like a line of the stick's table: partition 1 over cylinders 1 to
        ' 8000, the whole stick, ext3, labelled UFS910, the label the file list shows as <UFS910>.
        Dim receiver As New Receiver(running, "sda1 1 8000 ext3 UFS910")
        receiver.Installed(AfterExt3Install, files)
        Return receiver
    End Function

    ''' <summary>
    ''' Start, not Run, because App.Start serves a click that opens a dialog and does not wait for
    ''' it; WaitFor then returns the adv_form once it is shown.
    ''' </summary>
    Private Shared Function Advanced(app As App) As adv_form
        app.Start(Sub() app.Main.Button_advanced.PerformClick())
        Return app.WaitFor(Of adv_form)()
    End Function

    Private Shared Function Settings(receiver As Receiver) As String()
        Return File.ReadAllLines(Path.Combine(receiver.Part(1), "softusb2", "softusb2.conf"))
    End Function

    <Fact>
    Public Sub Unpack_puts_E2_into_the_named_folder_and_leaves_the_boot_menu()
        ' The archive holds etc/enigma2/settings with the text new, so finding that text under the
        ' typed folder shows the archive was unpacked there.
        Dim archive As String = Receiver.Archive("E2_5012.tar.gz", "etc/enigma2/settings", "new")
        Using receiver As Receiver = Installed(False), app As New App()
            ' The file dialog gets the archive path typed in and Open pressed; no rule answers the
            ' question whether to unpack to a folder, so App clicks OK or Yes, the unpack path.
            app.Reply("Wybierz dystrybucję", archive)
            app.Reply("Podaj nazwę katalogu", "moje E2")
            Dim adv As adv_form = Advanced(app)
            app.Run(Sub() adv.Button_rozpakowanie_e2.PerformClick())

            Assert.Equal("new", File.ReadAllText(Path.Combine(receiver.Part(1), "images", "moje E2", "etc", "enigma2", "settings")))
            Assert.Equal(AfterExt3Install, Settings(receiver))
        End Using
    End Sub

    <Fact>
    Public Sub An_empty_folder_name_ends_the_unpack()
        App.Registry()
        Using app As New App()
            app.Reply("Wybierz dystrybucję", Receiver.Archive("E2_5012.tar.gz"))
            ' An empty answer is not Nothing, so App puts the empty text into the input box and
            ' presses OK rather than Cancel.
            app.Reply("Podaj nazwę katalogu", "")
            Dim adv As adv_form = Advanced(app)
            app.Run(Sub() adv.Button_rozpakowanie_e2.PerformClick())
            ' Seen.Last is the text of the last dialog App answered, here the message that ends
            ' the job.
            Assert.Equal("Nie podano nazwy katalogu, kończę pracę...", app.Seen.Last())
        End Using
    End Sub

    <Fact>
    Public Sub Image_building_mounts_the_stick_and_makes_the_named_image_files()
        Dim archive As String = Receiver.Archive("E2_5012.tar.gz", "boot/uImage", "kernel")
        Using receiver As Receiver = Installed(False), app As New App()
            ' Answering No to the unpack question sends the same button down the image-building
            ' path instead.
            app.Reply("Czy chcesz rozpakować dystrybucję E2 do katalogu?", "No")
            app.Reply("Wybierz dystrybucję", archive)
            app.Reply("Podaj nazwę tworzonego image", "moje image")
            app.Reply("Podaj wielkość tworzonego image", "64")
            Dim adv As adv_form = Advanced(app)
            app.Run(Sub() adv.Button_rozpakowanie_e2.PerformClick())

            ' The .part file only has to exist, while the .uImage file must hold the kernel text
            ' from the archive's boot/uImage, and archives/tmp.tar.gz must not remain on the
            ' stick.
            Assert.True(File.Exists(Path.Combine(receiver.Part(1), "images", "moje image.part")))
            Assert.Equal("kernel", File.ReadAllText(Path.Combine(receiver.Part(1), "images", "moje image.uImage")))
            Assert.False(File.Exists(Path.Combine(receiver.Part(1), "archives", "tmp.tar.gz")))
        End Using
    End Sub

    ''' <summary>
    ''' Opens the telnet console through Start, as that click shows a dialog, and returns the
    ''' console form once shown.
    ''' </summary>
    Private Shared Function Console(app As App) As FormMTC
        Dim adv As adv_form = Advanced(app)
        app.Start(Sub() adv.Button_telnet.PerformClick())
        Return app.WaitFor(Of FormMTC)()
    End Function

    ''' <summary>
    ''' Calls a protected handler such as OnKeyPress by reflection, as keys have no PerformClick;
    ''' the lookup needs an overload taking exactly the runtime type of args, and Invoke fails on
    ''' Nothing when there is none.
    ''' </summary>
    Private Shared Sub Raise(target As Control, name As String, args As EventArgs)
        target.GetType().GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {args.GetType()}, Nothing).Invoke(target, {args})
    End Sub

    <Fact>
    Public Sub Telnet_console_logs_in_sends_commands_recalls_the_last_and_offers_presets()
        Using receiver As Receiver = Installed(False), app As New App()
            Dim mtc As FormMTC = Console(app)
            Dim answer As String = Nothing
            app.Run(Sub() answer = mtc.TextBoxmtcresponse.Text)
            ' A response ending in the shell prompt shows the login went through before any
            ' command is sent.
            Assert.EndsWith("/ # ", answer)
            app.Run(Sub()
                        ' The first command goes by the OK button and the second by Enter in the
                        ' command box; Up on the form must then bring back the last one, route.
                        mtc.TextBoxMTCcommand.Text = "ls /STORAGE"
                        mtc.ButtonOK.PerformClick()
                        mtc.TextBoxMTCcommand.Text = "route"
                        mtc.TextBoxMTCcommand.Focus()
                        Raise(mtc.TextBoxMTCcommand, "OnKeyPress", New KeyPressEventArgs(ChrW(Keys.Enter)))
                        answer = mtc.TextBoxmtcresponse.Text
                        Raise(mtc, "OnKeyDown", New KeyEventArgs(Keys.Up))
                    End Sub)
            Assert.Contains("USB1" & vbCrLf & "USB2", answer)
            Assert.Contains("default         127.0.0.254", answer)
            app.Run(Sub() answer = mtc.TextBoxMTCcommand.Text)
            Assert.Equal("route", answer)

            app.Run(Sub()
                        ' Choosing a preset must put the command after >> into the box with
                        ' <ipaddress> replaced by the registry's IP, 127.0.0.2.
                        mtc.ListBoxcommands.SelectedItem = "Ping tunera>>ping -c 1 <ipaddress>"
                        answer = mtc.TextBoxMTCcommand.Text
                    End Sub)
            Assert.Equal("ping -c 1 127.0.0.2", answer)
        End Using
    End Sub

    <Fact>
    Public Sub Telnet_console_puts_the_receiver_into_standby_configures_the_network_and_exits()
        Using receiver As Receiver = Installed(True), app As New App()
            app.Reply("Podaj poprawną bramę", "127.0.0.9")
            Dim mtc As FormMTC = Console(app)
            Dim answer As String = Nothing
            app.Run(Sub()
                        mtc.Button_standby.PerformClick()
                        mtc.TextBoxMTCcommand.Text = "ps"
                        mtc.ButtonOK.PerformClick()
                        answer = mtc.TextBoxmtcresponse.Text
                    End Sub)
            ' The telnet service echoes each line it receives, so ps followed by CRLF shows the
            ' command reached the receiver after standby.
            Assert.Contains(" ps" & vbCrLf, answer)
            Assert.DoesNotContain("pvrmain", answer)

            app.Run(Sub() mtc.Button_config_sieci.PerformClick())
            Assert.Contains("net 127.0.0.2 255.255.255.0 127.0.0.9 127.0.0.9", Settings(receiver))

            app.Run(Sub() mtc.Buttonexitmtc.PerformClick())
            Dim adv As adv_form = app.WaitFor(Of adv_form)()
            ' Closing the console hands back to the advanced window; Cancel is pressed only once
            ' it is enabled, and the test ends when it is hidden and the main window enabled.
            app.WaitUntil(Function() adv.Enabled)
            app.Run(Sub() adv.Cancel_Button.PerformClick())
            app.WaitUntil(Function() Not adv.Visible AndAlso app.Main.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub A_gateway_that_is_no_address_ends_the_network_configuration()
        Using receiver As Receiver = Installed(False), app As New App()
            app.Reply("Podaj poprawną bramę", "brama")
            Dim mtc As FormMTC = Console(app)
            app.Run(Sub() mtc.Button_config_sieci.PerformClick())
            Assert.Equal("Niepoprawny adres sieciowy. Kończę pracę...", app.Seen.Last())
        End Using
    End Sub

    <Fact>
    Public Sub BootMenu_shows_the_settings_writes_an_entry_for_a_chosen_folder_and_deletes_a_chosen_file()
        ' The extra files make images/moje E2 a folder to choose and archives/stare.tar.gz a file
        ' to delete.
        Using receiver As Receiver = Installed(False, "images/moje E2/etc/enigma2/settings", "x", "archives/stare.tar.gz", "x"), app As New App()
            Dim adv As adv_form = Advanced(app)
            app.Start(Sub() adv.Button3.PerformClick())
            Dim menu As BootMenu = app.WaitFor(Of BootMenu)()
            Dim status As String = Nothing
            ' Waits for the conf text to fill in, since it may still be empty when the form
            ' appears.
            app.WaitUntil(Function() menu.TextBoxsoftusb2.Text <> "")
            app.Run(Sub() status = menu.TextBoxsoftusb2.Text)
            Assert.Contains("image 2 'WELVIZO E2-4321'", status)

            app.Start(Sub() menu.Button_wybierz.PerformClick())
            Dim list As adv_filelist = app.WaitFor(Of adv_filelist)()
            app.WaitUntil(Function() list.ListBoxcleainingitems.Items.Count > 0)
            app.Run(Sub()
                        ' File list entries are the partition label in angle brackets followed by
                        ' the path on that partition.
                        list.ListBoxcleainingitems.SelectedItem = "<UFS910>/archives/stare.tar.gz"
                        list.Buttondelete.PerformClick()
                    End Sub)
            Assert.False(File.Exists(Path.Combine(receiver.Part(1), "archives", "stare.tar.gz")))
            app.Run(Sub()
                        list.ListBoxcleainingitems.SelectedItem = "<UFS910>/images/moje E2"
                        list.OK_Button.PerformClick()
                    End Sub)
            app.WaitUntil(Function() menu.TextBoxobraz.Text <> "")
            app.Run(Sub()
                        ' The saved entry must quote the folder path, which holds a space, where
                        ' the partdir in AfterExt3Install has no quotes.
                        menu.NumericUpDownpozycja.Value = 3
                        menu.TextBoxetykieta.Text = "Moje E2"
                        menu.Button_zapisz.PerformClick()
                        status = menu.TextBoxobraz.Text & vbLf & menu.TextBoxsoftusb2.Text
                    End Sub)
            Assert.StartsWith("/images/moje E2" & vbLf, status)
            Assert.Contains("image 3 'Moje E2' e2 partdir '/images/moje E2' UFS910", status)
            Assert.Contains("image 3 'Moje E2' e2 partdir '/images/moje E2' UFS910", Settings(receiver))
        End Using
    End Sub

    <Fact>
    Public Sub Backup_keeps_the_E2_settings_on_the_stick_and_the_PC_both_copies_restore_them_and_the_PC_copy_is_deleted()
        ' The settings text old is what each restore below must bring back.
        Using receiver As Receiver = Installed(False, "images/E2_mod_WELVIZO.image/etc/enigma2/settings", "old"), app As New App()
            Dim settings As String = Path.Combine(receiver.Part(1), "images", "E2_mod_WELVIZO.image", "etc", "enigma2", "settings")
            Dim adv As adv_form = Advanced(app)
            app.Start(Sub() adv.Button_kopia_e2.PerformClick())
            Dim dialog As adv_backup_restore = app.WaitFor(Of adv_backup_restore)()
            Try
                app.Run(Sub() dialog.Button_kopia.PerformClick())
                Assert.Equal("Kopia ustawień E2 zakończona.", app.Seen.Last())
                ' Single fails unless exactly one backup_ folder exists; Substring(7) drops the
                ' seven characters of backup_, so backup_X gives the stamp X that also names the
                ' files on the stick.
                Dim stamp As String = Path.GetFileName(Directory.GetDirectories(App.Folder, "backup_*").Single()).Substring(7)
                ' Sorted by name, e2_STAMP.sh comes before e2_STAMP.tar.gz, as s sorts before t,
                ' matching the expected array.
                Assert.Equal({"e2_" & stamp & ".sh", "e2_" & stamp & ".tar.gz"}, Directory.GetFiles(Path.Combine(receiver.Part(1), "backup")).Select(AddressOf Path.GetFileName).OrderBy(Function(n) n))
                Assert.True(File.Exists(Path.Combine(App.Folder, "backup_" & stamp, "e2_" & stamp & ".tar.gz")))

                ' Each round first overwrites the settings, so reading old again proves a restore
                ' from that copy: the stick's .sh item, then the PC one.
                For Each copy In {".sh", "<PC>"}
                    File.WriteAllText(settings, "changed")
                    app.Start(Sub() dialog.Button_przywracanie.PerformClick())
                    Dim list As adv_filelist = app.WaitFor(Of adv_filelist)()
                    app.WaitUntil(Function() list.ListBoxcleainingitems.Items.Count > 0)
                    app.Run(Sub()
                                list.ListBoxcleainingitems.SelectedItem = list.ListBoxcleainingitems.Items.Cast(Of String)().First(Function(i) i.Contains(copy))
                                list.OK_Button.PerformClick()
                            End Sub)
                    Assert.Equal("old", File.ReadAllText(settings))
                Next

                app.Start(Sub() dialog.Button_przywracanie.PerformClick())
                Dim copies As adv_filelist = app.WaitFor(Of adv_filelist)()
                app.WaitUntil(Function() copies.ListBoxcleainingitems.Items.Count > 0)
                app.Run(Sub()
                            ' The PC copy is listed as <PC>, a backslash and the backup folder's
                            ' name; deleting it must remove that folder from App.Folder.
                            copies.ListBoxcleainingitems.SelectedItem = "<PC>\backup_" & stamp
                            copies.Buttondelete.PerformClick()
                        End Sub)
                Assert.False(Directory.Exists(Path.Combine(App.Folder, "backup_" & stamp)))
            Finally
                ' App.Folder is the program's own folder and outlives the test, so backup folders
                ' are removed even after a failed assertion, or the Single above would fail on the
                ' next run.
                For Each folder In Directory.GetDirectories(App.Folder, "backup_*")
                    Directory.Delete(folder, True)
                Next
            End Try
        End Using
    End Sub

End Class
