''' <summary>The jobs the main window starts, run as a user runs them against the stand-in receiver.</summary>
Public Class MainWindowTests

    ''' <summary>
    ''' The softusb2.conf lines an EXT3 install leaves: the device is ext, and image 2 boots the E2
    ''' tree from a partdir folder.
    ''' </summary>
    Private Shared ReadOnly AfterExt3Install As String() = {"install 2nd", "device usb ext UFS910", "bootmenu 2 5", "image 1 'Flash WELVIZO 2,02' pvr202 flash", "image 2 'WELVIZO E2-4321' e2 partdir /images/E2_mod_WELVIZO.image UFS910", "lastboot 2"}
    ''' <summary>
    ''' The FAT counterpart: device fat, and image 2 boots from softusb image files under ../images
    ''' instead of a folder.
    ''' </summary>
    Private Shared ReadOnly AfterFatInstall As String() = {"install 2nd", "device usb fat UFS910", "bootmenu 2 5", "image 1 'Flash WELVIZO 2,02' pvr202 flash", "image 2 'WELVIZO E2-4321' e2 softusb ../images/E2_mod_WELVIZO", "lastboot 2"}

    ''' <summary>
    ''' Reads a value the program saved under HKCU\SCmini; Registry.GetValue gives Nothing when the
    ''' value is missing.
    ''' </summary>
    Private Shared Function Setting(name As String) As Object
        Return Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\SCmini", name, Nothing)
    End Function

    ''' <summary>
    ''' The boot menu settings on the stick's partition 1, as the install or update wrote them.
    ''' </summary>
    Private Shared Function Settings(receiver As Receiver) As String
        Return File.ReadAllText(Path.Combine(receiver.Part(1), "softusb2", "softusb2.conf"))
    End Function

    <Fact>
    Public Sub Install_on_EXT3_puts_E2_and_the_boot_menu_on_the_stick()
        App.Registry()
        ' The archive's name carries the version 4321 that appears as E2-4321 in the boot menu
        ' entry.
        Dim archive As String = Receiver.Archive("E2_4321.tar.gz", "etc/enigma2/settings", "config.tv=1")
        Using receiver As New Receiver(False), app As New App()
            ' Replies are matched to prompts by their text; the EXT3 question gets no reply here,
            ' unlike the FAT test where answering No leads to the FAT layout.
            app.Reply("Czy korzystasz z WELVIZO 2.02.X?", "Yes")
            app.Reply("Podaj adres IP tunera", "127.0.0.2")
            app.Reply("Wybierz dystrybucję", archive)
            app.Run(Sub() app.Main.buttoninstalacja.PerformClick())

            ' The settings file from the archive shows up inside the image folder, so E2 was
            ' unpacked as a directory tree.
            Assert.Equal("config.tv=1", File.ReadAllText(Path.Combine(receiver.Part(1), "images", "E2_mod_WELVIZO.image", "etc", "enigma2", "settings")))
            Assert.True(File.Exists(Path.Combine(receiver.Part(1), "softusb2", "softusb2.sh")))
            Dim written As String = Settings(receiver)
            Assert.Contains("device usb ext UFS910", written)
            Assert.Contains("image 1 'Flash WELVIZO 2,02' pvr202 flash", written)
            Assert.Contains("image 2 'WELVIZO E2-4321' e2 partdir /images/E2_mod_WELVIZO.image UFS910", written)
            Assert.Contains("lastboot 2", written)
            ' The answered address and the EXT3 choice are kept in the registry, which the update
            ' tests preset to the same values.
            Assert.Equal("127.0.0.2", Setting("IP"))
            Assert.Equal("EXT3", Setting("EXT3"))
        End Using
    End Sub

    <Fact>
    Public Sub Install_on_FAT_builds_the_image_files_swap_and_the_boot_menu()
        App.Registry()
        Dim archive As String = Receiver.Archive("E2_4321.tar.gz", "boot/uImage", "kernel")
        Using receiver As New Receiver(False), app As New App()
            app.Reply("Czy chcesz wykonać instalację na EXT3?", "No")
            app.Reply("Czy korzystasz z WELVIZO 2.02.X?", "Yes")
            app.Reply("Podaj adres IP tunera", "127.0.0.2")
            app.Reply("Wybierz dystrybucję", archive)
            app.Run(Sub() app.Main.buttoninstalacja.PerformClick())

            ' On FAT the image is a .part file plus a separate uImage taken from the archive's
            ' boot/uImage, and a swap file is made beside the boot tools.
            Assert.True(File.Exists(Path.Combine(receiver.Part(1), "images", "E2_mod_WELVIZO.part")))
            Assert.Equal("kernel", File.ReadAllText(Path.Combine(receiver.Part(1), "images", "E2_mod_WELVIZO.uImage")))
            Assert.True(File.Exists(Path.Combine(receiver.Part(1), "softusb2", "swap.part")))
            Dim written As String = Settings(receiver)
            Assert.Contains("device usb fat UFS910", written)
            Assert.Contains("image 1 'Flash WELVIZO 2,02' pvr202 flash", written)
            Assert.Contains("image 2 'WELVIZO E2-4321' e2 softusb ../images/E2_mod_WELVIZO", written)
            Assert.Contains("lastboot 2", written)
        End Using
    End Sub

    <Fact>
    Public Sub Update_on_EXT3_puts_a_running_receiver_into_standby_and_unpacks_the_new_E2()
        App.Registry("IP", "127.0.0.2", "Wersja", " v. 0.7", "EXT3", "EXT3")
        Dim archive As String = Receiver.Archive("E2_5012.tar.gz", "etc/enigma2/settings", "new")
        Using receiver As New Receiver(True, "sda1 1 8000 ext3 UFS910"), app As New App()
            ' Lays down the state an earlier 4321 install left, plus a stray old.txt inside the
            ' image.
            receiver.Installed(AfterExt3Install, "images/E2_mod_WELVIZO.image/etc/enigma2/settings", "old", "images/E2_mod_WELVIZO.image/old.txt", "old")
            app.Reply("Wybierz dystrybucję", archive)
            app.Run(Sub() app.Main.Button_update.PerformClick())

            Dim image As String = Path.Combine(receiver.Part(1), "images", "E2_mod_WELVIZO.image")
            Assert.Equal("new", File.ReadAllText(Path.Combine(image, "etc", "enigma2", "settings")))
            ' The stray file is gone, so the image folder is replaced rather than merged.
            Assert.False(File.Exists(Path.Combine(image, "old.txt")))
            Dim written As String = Settings(receiver)
            Assert.Contains("image 2 'WELVIZO E2-5012' e2 partdir /images/E2_mod_WELVIZO.image UFS910", written)
            Assert.DoesNotContain("E2-4321", written)
            Assert.Contains("device usb ext UFS910", written)
            ' The standby notice goes to akcje.log only; the next assert checks that it never
            ' reached a dialog.
            Assert.Contains("Tuner jest uruchomiony, próbuję go wyłączyć...", File.ReadAllText(Path.Combine(App.Folder, "akcje.log")))
            Assert.DoesNotContain(app.Seen, Function(t) t.Contains("Tuner jest uruchomiony"))
        End Using
    End Sub

    <Fact>
    Public Sub Update_on_FAT_builds_new_image_files_and_keeps_the_swap()
        App.Registry("IP", "127.0.0.2", "Wersja", " v. 0.7", "EXT3", "EXT3")
        Dim archive As String = Receiver.Archive("E2_5012.tar.gz", "boot/uImage", "new kernel")
        Using receiver As New Receiver(False, "sda1 1 8000 vfat UFS910"), app As New App()
            ' The old swap holds known text so the test can tell it was kept, while the .part and
            ' uImage are checked for new content.
            receiver.Installed(AfterFatInstall, "softusb2/swap.part", "old swap", "images/E2_mod_WELVIZO.part", "old", "images/E2_mod_WELVIZO.uImage", "old kernel")
            ' The stick here is vfat, so the EXT3 question is answered No even though the registry
            ' says EXT3.
            app.Reply("Pen sformatowany na EXT3?", "No")
            app.Reply("Wybierz dystrybucję", archive)
            app.Run(Sub() app.Main.Button_update.PerformClick())

            Assert.NotEqual("old", File.ReadAllText(Path.Combine(receiver.Part(1), "images", "E2_mod_WELVIZO.part")))
            Assert.Equal("new kernel", File.ReadAllText(Path.Combine(receiver.Part(1), "images", "E2_mod_WELVIZO.uImage")))
            Assert.Equal("old swap", File.ReadAllText(Path.Combine(receiver.Part(1), "softusb2", "swap.part")))
            Assert.Contains("image 2 'WELVIZO E2-5012' e2 softusb ../images/E2_mod_WELVIZO", Settings(receiver))
        End Using
    End Sub

    <Fact>
    Public Sub Octagon_install_makes_BOOT_and_E2_partitions_unpacks_E2_and_copies_the_kernel()
        App.Registry()
        Dim archive As String = Receiver.Archive("E2_4321.tar.gz", "boot/uImage", "kernel", "etc/enigma2/settings", "config.tv=1")
        Using receiver As New Receiver(False), app As New App()
            app.Reply("Podaj adres IP tunera", "127.0.0.2")
            app.Reply("Wybierz dystrybucję", archive)
            ' Choosing the Octagon radio before the click sends the install down the Octagon path.
            app.Run(Sub()
                        app.Main.Radio_Octan.Checked = True
                        app.Main.buttoninstalacja.PerformClick()
                    End Sub)

            Assert.Equal({"sda1 1 20 vfat BOOT", "sda2 21 8000 ext3 E2"}, File.ReadAllLines(Path.Combine(receiver.Stick, "table")))
            ' Content is checked through the receiver's STORAGE/USB2 and USB1 paths, and no .gz
            ' file may be left on partition 2 after unpacking.
            Assert.Equal("config.tv=1", File.ReadAllText(Path.Combine(receiver.Root, "STORAGE", "USB2", "etc", "enigma2", "settings")))
            Assert.Empty(Directory.GetFiles(receiver.Part(2), "*.gz"))
            Assert.Equal("kernel", File.ReadAllText(Path.Combine(receiver.Root, "STORAGE", "USB1", "uImage")))
        End Using
    End Sub

    <Fact>
    Public Sub Cancelling_the_Octagon_wipe_leaves_the_stick_as_it_was()
        App.Registry()
        ' The stick starts with one vfat DANE partition that the wipe would replace.
        Using receiver As New Receiver(False, "sda1 1 8000 vfat DANE"), app As New App()
            app.Reply("Podaj adres IP tunera", "127.0.0.2")
            app.Reply("Wybierz dystrybucję", Receiver.Archive("E2_4321.tar.gz"))
            app.Reply("Naciśnij OK aby oczyścić pen-a", "Cancel")
            app.Run(Sub()
                        app.Main.Radio_Octan.Checked = True
                        app.Main.buttoninstalacja.PerformClick()
                    End Sub)
            ' Cancelling at the wipe prompt leaves the table file line for line, and the window
            ' still shows the Octagon choice.
            Assert.Equal({"sda1 1 8000 vfat DANE"}, File.ReadAllLines(Path.Combine(receiver.Stick, "table")))
            Assert.True(app.Main.Radio_Octan.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub An_empty_address_box_ends_the_task()
        App.Registry()
        Using app As New App()
            app.Reply("Wybierz dystrybucję", Receiver.Archive("E2_5012.tar.gz"))
            ' An empty address box stops the update, with this message as the last text shown.
            app.Reply("Podaj adres IP tunera", "")
            app.Run(Sub() app.Main.Button_update.PerformClick())
            Assert.Equal("Adres IP nie podany, przerywam pracę!!!", app.Seen.Last())
        End Using
    End Sub

    <Fact>
    Public Sub A_cancelled_file_dialog_ends_the_task()
        Using app As New App()
            ' No reply is registered for the file dialog, so it yields no file and the install
            ' stops.
            app.Run(Sub() app.Main.buttoninstalacja.PerformClick())
            Assert.Equal("Nie wybrano pliku, kończę pracę...", app.Seen.Last())
        End Using
    End Sub

    <Fact>
    Public Sub An_update_without_a_UFS910_partition_ends_the_task()
        App.Registry("IP", "127.0.0.2", "Wersja", " v. 0.7", "EXT3", "EXT3")
        ' No table is given, so the stick has no partition labelled UFS910 for the update to find.
        Using receiver As New Receiver(False), app As New App()
            app.Reply("Wybierz dystrybucję", Receiver.Archive("E2_5012.tar.gz"))
            app.Run(Sub() app.Main.Button_update.PerformClick())
            Assert.Equal("Partycja z SoftUSB2 nie znaleziona. Kończę pracę...", app.Seen.Last())
        End Using
    End Sub

    <Fact>
    Public Sub The_install_warns_of_a_running_receiver()
        App.Registry()
        Using receiver As New Receiver(True), app As New App()
            app.Reply("Podaj adres IP tunera", "127.0.0.2")
            app.Reply("Wybierz dystrybucję", Receiver.Archive("E2_4321.tar.gz"))
            ' Cancel at the format prompt ends the run; only the running-receiver warning seen on
            ' the way is checked.
            app.Reply("Naciśnij OK aby sformatować dysk", "Cancel")
            app.Run(Sub() app.Main.buttoninstalacja.PerformClick())
            Assert.Contains("Tuner jest uruchomiony. Może to zakłócić działanie programu", app.Seen)
        End Using
    End Sub

End Class
