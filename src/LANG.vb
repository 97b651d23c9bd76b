''' <summary>
''' Reads interface translations from translations_file. That text is made of msgid "text" entries,
''' each followed by msgXX "translation" lines, where XX is a two-letter language code.
''' fill_dropdownmenu fills the language list from the codes that come before the first msgid.
''' translate returns the text for SCmini.language, leaves it unchanged for PL or when no match is
''' found, and on request appends unknown texts to scmini.translations with an msgEN placeholder.
''' </summary>
Public Module LANG
    Public translations_file As String = "" 'language file
    Public new_translations As String = ""

    Public Sub fill_dropdownmenu()
        Dim lang As String = Mid(translations_file, 7)
        Dim pos As Integer

        If lang = "" Then Exit Sub
        lang = Mid(lang, 1, InStr(lang, "msgid") - 1)
        While InStr(lang, "msg")

            pos = InStr(lang, "msg")
            SCmini.ComboBoxlanguage.Items.Add(Mid(lang, pos + 3, 2))
            ' Moves past msg and the two-letter code, so the next search starts after it.
            lang = Mid(lang, pos + 5)
            SCmini.ComboBoxlanguage.Visible = True
        End While

    End Sub


    Public Function translate(tekst As String, Optional update_translations_file As Boolean = False) As String
        Dim NewText As String = tekst
        If update_translations_file Then
            If InStr(translations_file, tekst) < 1 Then
                If IO.File.Exists(SCmini.appPath + "\scmini.translations") Then

                    Dim plik As New IO.StreamWriter(SCmini.appPath + "\scmini.translations", True)
                    Try
                        plik.WriteLine("")
                        plik.WriteLine("msgid " & Chr(34) & tekst & Chr(34))
                        plik.WriteLine("msgEN " & Chr(34) & "TRANSLATE: " & tekst & Chr(34))
                    Catch ex As Exception

                    End Try

                    plik.Close()
                    plik = Nothing
                End If

            End If
        End If

        If SCmini.language <> "PL" Then
            If InStr(translations_file, "msgid " & Chr(34) & tekst) Then

                Dim pos As Integer = InStr(translations_file, "msgid " & Chr(34) & tekst)
                Dim lang As String = Mid(translations_file, pos)
                If InStr(lang, "msg" & SCmini.language) Then
                    ' Skips the five-character tag, the space and the opening quote.
                    lang = Mid(lang, InStr(lang, "msg" & SCmini.language) + 7)
                    NewText = Mid(lang, 1, InStr(lang, Chr(34)) - 1)
                End If

            End If
        End If

        Return NewText
    End Function

End Module
