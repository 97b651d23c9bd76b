Public Class KathreinTests

    Private Shared Function Setting(name As String) As Object
        Return Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\SCmini", name, Nothing)
    End Function

    <Fact>
    Public Sub Install_on_EXT3_puts_E2_and_the_boot_menu_on_the_stick()
        App.Registry()
        Dim archive As String = Receiver.Archive("E2_4321.tar.gz", "etc/enigma2/settings", "config.tv=1")
        Using receiver As New Receiver(False), app As New App()
            app.Reply("Czy korzystasz z WELVIZO 2.02.X?", "Yes")
            app.Reply("Podaj adres IP tunera", "127.0.0.2")
            app.Reply("Wybierz dystrybucję", archive)
            app.Run(Sub() app.Main.buttoninstalacja.PerformClick())

            Dim sda1 As String = receiver.Part(1)
            Assert.Equal("config.tv=1", File.ReadAllText(Path.Combine(sda1, "images", "E2_mod_WELVIZO.image", "etc", "enigma2", "settings")))
            Assert.True(File.Exists(Path.Combine(sda1, "softusb2", "softusb2.sh")))
            Dim settings As String = File.ReadAllText(Path.Combine(sda1, "softusb2", "softusb2.conf"))
            Assert.Contains("device usb ext UFS910", settings)
            Assert.Contains("image 1 'Flash WELVIZO 2,02' pvr202 flash", settings)
            Assert.Contains("image 2 'WELVIZO E2-4321' e2 partdir /images/E2_mod_WELVIZO.image UFS910", settings)
            Assert.Contains("lastboot 2", settings)
            Assert.Equal("127.0.0.2", Setting("IP"))
            Assert.Equal("EXT3", Setting("EXT3"))
        End Using
    End Sub

End Class
