''' <summary>
''' Starts the program through App: the first run writes the log header and saves the version in the
''' registry, a later run enables more buttons, the ini picks a language, and Exit ends the program.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Start_opens_the_window_and_a_later_start_enables_update_and_advanced()
        App.Registry()
        Using app As New App()
            Assert.True(app.Main.buttoninstalacja.Visible)
            ' The log may start with a byte order mark, which is trimmed before the header is
            ' compared.
            Assert.StartsWith("===============================================" & vbCrLf & "====Uruchomienie mini instalatora SoftUSB2", File.ReadAllText(Path.Combine(App.Folder, "akcje.log")).TrimStart(ChrW(&HFEFF)))
        End Using
        Assert.Equal(" v. 0.7", Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\SCmini", "Wersja", Nothing))
        Using app As New App()
            Assert.True(app.Main.Button_update.Enabled)
            Assert.True(app.Main.Button_advanced.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub English_in_scmini_ini_translates_the_buttons_by_their_own_entry()
        Dim ini As String = Path.Combine(App.Folder, "scmini.ini")
        Dim translations As String = Path.Combine(App.Folder, "scmini.translations")
        File.WriteAllText(ini, "EN" & vbCrLf)
        ' Both a longer msgid containing Wyjście and its own entry are present, so the button must
        ' take the exact entry's text.
        File.WriteAllText(translations, "LANGS msgEN" & vbLf & vbLf & "msgid ""Kliknij Wyjście""" & vbLf & "msgEN ""Click Exit""" & vbLf & vbLf & "msgid ""Wyjście""" & vbLf & "msgEN ""Exit""" & vbLf)
        Try
            Using app As New App()
                Assert.Equal("Exit", app.Main.Buttonexit.Text)
            End Using
        Finally
            File.Delete(ini)
            File.Delete(translations)
            ' Clears the translations file path the run left in LANG, so later tests do not pick
            ' it up.
            LANG.translations_file = ""
        End Try
    End Sub

    <Fact>
    Public Sub Exit_closes_the_window()
        Using app As New App()
            app.Start(Sub() app.Main.Buttonexit.PerformClick())
            Assert.True(app.Ended())
        End Using
    End Sub

End Class
