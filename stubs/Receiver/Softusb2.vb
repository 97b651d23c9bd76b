' Stand-in receiver: answers ./softusb2.sh, the SoftUSB2 boot tools' script that the program
' unpacks on the stick. Its settings are kept beside the script in softusb2.conf, a line a key
' ("image N" a line an image number).
Imports System.Formats.Tar
Imports System.IO
Imports System.IO.Compression
Imports System.Text.RegularExpressions

Module Softusb2

    Private Const Usage As String = "Usage: softusb2.sh install 2nd|ipbox | set KEY ARGS | status | mkimage ARCHIVE TARGET SIZE | mkswap SIZE" & vbLf

    Function Run(a As List(Of String), s As Session) As String
        Dim folder As String = Shell.Host(s.Cwd, "/")
        Dim conf As String = Path.Combine(folder, "softusb2.conf")
        Select Case If(a.FirstOrDefault(), "")
            Case "install"
                If a.Count < 2 OrElse (a(1) <> "2nd" AndAlso a(1) <> "ipbox") Then Return Usage
                Store(conf, "install", "install " & a(1))
                Return "Installing " & a(1) & " boot loader... done" & vbLf
            Case "set"
                If a.Count < 3 Then Return Usage
                Store(conf, If(a(1) = "image", "image " & a(2), a(1)), String.Join(" ", a.Skip(1).Select(AddressOf Quote)))
                Return ""
            Case "status"
                Dim settings As String = If(File.Exists(conf), File.ReadAllText(conf), "")
                Return "SoftUSB2 settings:" & vbLf & settings & "MAC: " & HWaddr & vbLf
            Case "mkimage"
                If a.Count < 4 OrElse Not IsNumeric(a(3)) Then Return Usage
                Dim archive As String = Shell.Host(a(1), s.Cwd)
                Dim target As String = Shell.Host(a(2), s.Cwd)
                If Not File.Exists(archive) Then Return "mkimage: " & a(1) & ": No such file or directory" & vbLf
                ' The .part holds the archive's files as one tar image; the .uImage is its
                ' boot/uImage kernel, empty when the archive has none.
                Using gz As New GZipStream(File.OpenRead(archive), CompressionMode.Decompress), part As FileStream = File.Create(target & ".part")
                    gz.CopyTo(part)
                End Using
                Using kernel As FileStream = File.Create(target & ".uImage"), reader As New TarReader(File.OpenRead(target & ".part"))
                    Dim entry As TarEntry = reader.GetNextEntry()
                    While entry IsNot Nothing
                        If entry.Name.TrimStart("."c, "/"c) = "boot/uImage" AndAlso entry.DataStream IsNot Nothing Then entry.DataStream.CopyTo(kernel)
                        entry = reader.GetNextEntry()
                    End While
                End Using
                Return "Creating " & a(2) & ".part (" & a(3) & " MB) and " & a(2) & ".uImage... done" & vbLf
            Case "mkswap"
                If a.Count < 2 OrElse Not IsNumeric(a(1)) Then Return Usage
                File.WriteAllText(Path.Combine(folder, "swap.part"), "swap " & a(1) & " MB" & vbLf)
                Return "Creating swap.part (" & a(1) & " MB)... done" & vbLf
        End Select
        Return Usage
    End Function

    Private Sub Store(conf As String, key As String, line As String)
        Dim lines As List(Of String) = If(File.Exists(conf), File.ReadAllLines(conf).ToList(), New List(Of String))
        lines.RemoveAll(Function(l) l = key OrElse l.StartsWith(key & " "))
        lines.Add(line)
        File.WriteAllLines(conf, lines)
    End Sub

    ''' <summary>A word as the shell reads it back: in single quotes when it holds more than plain characters.</summary>
    Private Function Quote(word As String) As String
        If Regex.IsMatch(word, "^[A-Za-z0-9_./:=+,-]+$") Then Return word
        Return "'" & word.Replace("'", "'\''") & "'"
    End Function

End Module
