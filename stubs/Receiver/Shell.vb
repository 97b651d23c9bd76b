' Stand-in receiver: the shell that answers each telnet line. Words with single and double quotes,
' unquoted * and ? globs, "a | grep PATTERN" and "> FILE"; the receiver's commands work on the
' folder that is its "/", and its tools on the virtual stick.
Imports System.Formats.Tar
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>One telnet login: its current folder, and fdisk while it runs.</summary>
Public Class Session
    Public Cwd As String = "/"
    Public Fdisk As Fdisk

    Public Function Prompt() As String
        Return If(Fdisk IsNot Nothing, Fdisk.Prompt(), Cwd & " # ")
    End Function

    Public Function Run(line As String) As String
        If Fdisk Is Nothing Then Return Shell.Run(line, Me)
        Dim output As String = Fdisk.Key(line)
        If Fdisk.Done Then Fdisk = Nothing
        Return output
    End Function
End Class

Module Shell

    ' A quoted * or ? stands as one of these until globbing is done, so that it does not glob.
    Private Const QuotedStar As Char = ChrW(1)
    Private Const QuotedMark As Char = ChrW(2)
    ' Marks the operators | and > among the words.
    Private Const Op As Char = ChrW(3)

    ''' <summary>The processes that ps lists; the running receiver adds ./pvrmain and STVID.</summary>
    Public Processes As New List(Of String)({"init", "/sbin/syslogd", "/usr/sbin/inetd", "/usr/sbin/telnetd"})

    ''' <summary>The receiver path for a path typed in cwd, with "." and ".." worked out.</summary>
    Public Function Resolve(typed As String, cwd As String) As String
        Dim parts As New List(Of String)
        For Each part In (If(typed.StartsWith("/"), "", cwd & "/") & typed).Split("/"c)
            If part = ".." Then
                If parts.Count > 0 Then parts.RemoveAt(parts.Count - 1)
            ElseIf part <> "" AndAlso part <> "." Then
                parts.Add(part)
            End If
        Next
        Return "/" & String.Join("/", parts)
    End Function

    ''' <summary>Where a path typed in cwd lies in this machine's folder.</summary>
    Public Function Host(typed As String, cwd As String) As String
        Return Root & Resolve(typed, cwd)
    End Function

    Public Function Run(line As String, s As Session) As String
        Dim words As New List(Of String)
        For Each word In Split(line)
            If word(0) <> Op AndAlso (word.Contains("*"c) OrElse word.Contains("?"c)) Then
                Dim found = Glob(word, s.Cwd)
                If found.Count > 0 Then words.AddRange(found) Else words.Add(word)
            Else
                words.Add(word)
            End If
        Next
        words = words.Select(Function(w) w.Replace(QuotedStar, "*"c).Replace(QuotedMark, "?"c)).ToList()

        ' Stages are split at |; a stage that ends in "> FILE" writes its output there.
        Dim output As String = Nothing
        Do
            Dim bar As Integer = words.IndexOf(Op & "|")
            Dim stage = If(bar < 0, words, words.Take(bar).ToList())
            words = If(bar < 0, New List(Of String), words.Skip(bar + 1).ToList())
            Dim target As String = Nothing
            Dim arrow As Integer = stage.IndexOf(Op & ">")
            If arrow >= 0 Then
                ' A > with no word after it leaves the output to be returned, where sh stops with
                ' a syntax error.
                If arrow + 1 < stage.Count Then target = stage(arrow + 1)
                stage = stage.Take(arrow).ToList()
            End If
            output = If(output Is Nothing, Exec(stage, s), Filter(stage, output))
            If target IsNot Nothing Then
                File.WriteAllText(Host(target, s.Cwd), output)
                output = ""
            End If
        Loop While words.Count > 0
        Return output
    End Function

    ''' <summary>The words of a line, and the operators | and > as Op followed by the sign.</summary>
    Private Function Split(line As String) As List(Of String)
        Dim words As New List(Of String)
        Dim word As New StringBuilder()
        Dim inWord As Boolean = False
        Dim finish = Sub()
                         If inWord Then words.Add(word.ToString())
                         word.Clear()
                         inWord = False
                     End Sub
        Dim i As Integer = 0
        While i < line.Length
            Dim c As Char = line(i)
            ' Only blanks, quotes, backslashes, | and > are read specially: ;, &&, < and $ stay
            ' inside words as plain characters, so "cd x; ls" does not run two commands and no
            ' variable is expanded, unlike sh.
            Select Case c
                Case " "c, ControlChars.Tab
                    finish()
                Case "'"c
                    Dim close As Integer = line.IndexOf("'"c, i + 1)
                    If close < 0 Then close = line.Length
                    word.Append(Protect(line.Substring(i + 1, close - i - 1)))
                    inWord = True
                    i = close
                Case """"c
                    inWord = True
                    i += 1
                    While i < line.Length AndAlso line(i) <> """"c
                        ' Inside double quotes a backslash is dropped before any character,
                        ' whereas sh keeps it unless it comes before $, `, ", \ or a newline;
                        ' "a\b" reads here as ab, where sh gives a\b.
                        If line(i) = "\"c AndAlso i + 1 < line.Length Then i += 1
                        word.Append(Protect(line(i)))
                        i += 1
                    End While
                Case "\"c
                    i += 1
                    If i < line.Length Then word.Append(Protect(line(i)))
                    inWord = True
                Case "|"c, ">"c
                    finish()
                    words.Add(Op & c)
                Case Else
                    word.Append(c)
                    inWord = True
            End Select
            i += 1
        End While
        finish()
        Return words
    End Function

    Private Function Protect(text As String) As String
        Return text.Replace("*"c, QuotedStar).Replace("?"c, QuotedMark)
    End Function

    ''' <summary>The paths that a pattern with * or ? matches, sorted, in the form typed.</summary>
    Private Function Glob(pattern As String, cwd As String) As List(Of String)
        Dim lead As String = If(pattern.StartsWith("/"), "/", "")
        Dim found As New List(Of String) From {""}
        For Each part In pattern.Split("/"c, StringSplitOptions.RemoveEmptyEntries)
            Dim matches As New List(Of String)
            For Each prefix In found
                If part.Contains("*"c) OrElse part.Contains("?"c) Then
                    Dim folder As String = Host(lead & prefix, cwd)
                    If Not Directory.Exists(folder) Then Continue For
                    Dim matcher As New Regex("^" & Regex.Escape(part).Replace("\*", ".*").Replace("\?", ".").Replace(QuotedStar, "\*").Replace(QuotedMark, "\?") & "$")
                    For Each name In Directory.GetFileSystemEntries(folder).Select(Function(e) Path.GetFileName(e)).OrderBy(Function(n) n, StringComparer.Ordinal)
                        If matcher.IsMatch(name) AndAlso (Not name.StartsWith(".") OrElse part.StartsWith(".")) Then matches.Add(prefix & name & "/")
                    Next
                Else
                    matches.Add(prefix & part & "/")
                End If
            Next
            found = matches
        Next
        Return found.Select(Function(f) lead & f.TrimEnd("/"c)).Where(Function(f) File.Exists(Host(f, cwd)) OrElse Directory.Exists(Host(f, cwd))).ToList()
    End Function

    ''' <summary>grep PATTERN over the lines of the stage before.</summary>
    Private Function Filter(stage As List(Of String), input As String) As String
        ' After a pipe only grep runs, and any other command is reported as not found. The last
        ' word is taken as the pattern, so flags such as -v or -i are ignored, and the pattern is
        ' a .NET regular expression rather than grep's basic one.
        If stage.Count < 2 OrElse stage(0) <> "grep" Then Return "-sh: " & If(stage.Count > 0, stage(0), "|") & ": not found" & vbLf
        Dim pattern As New Regex(stage.Last())
        Return String.Concat(input.Split(vbLf).Where(Function(l) l <> "" AndAlso pattern.IsMatch(l)).Select(Function(l) l & vbLf))
    End Function

    ''' <summary>Runs one command; its output is a text of LF-ended lines.</summary>
    Private Function Exec(args As List(Of String), s As Session) As String
        If args.Count = 0 Then Return ""
        Dim name As String = args(0)
        Dim a As List(Of String) = args.Skip(1).ToList()
        Dim flags As String = String.Concat(a.Where(Function(w) w.StartsWith("-")))
        Dim paths As List(Of String) = a.Where(Function(w) Not w.StartsWith("-")).ToList()
        Dim out As New StringBuilder()
        Dim say = Sub(text As String) out.Append(text & vbLf)
        Select Case name
            Case "ps"
                say("  PID USER       VSZ STAT COMMAND")
                For i = 0 To Processes.Count - 1
                    ' PIDs come from list position as 37·i+1 (1, 38, 75, ...), so they shift when
                    ' killall removes an earlier entry, which real PIDs never do.
                    say((i * 37 + 1).ToString().PadLeft(5) & " root      1524 S    " & Processes(i))
                Next
                say(" 9999 root      1524 R    ps")
            Case "killall"
                For Each p In paths
                    If Processes.RemoveAll(Function(c) c = p OrElse Path.GetFileName(c) = p) = 0 Then say("killall: " & p & ": no process killed")
                Next
            Case "sync"
            Case "chmod"
                For Each p In paths.Skip(1)
                    Dim target As String = Host(p, s.Cwd)
                    If Not File.Exists(target) AndAlso Not Directory.Exists(target) Then
                        say("chmod: " & p & ": No such file or directory")
                    ElseIf paths(0).All(AddressOf Char.IsDigit) Then
                        File.SetUnixFileMode(target, CType(Convert.ToInt32(paths(0), 8), UnixFileMode))
                    ElseIf paths(0).Contains("+x") Then
                        ' Any mode holding +x, such as u+x, sets execute for owner, group and
                        ' others alike, where chmod u+x sets the owner's only. Other symbolic
                        ' modes, such as u+w, change nothing and print nothing.
                        File.SetUnixFileMode(target, File.GetUnixFileMode(target) Or CType(&O111, UnixFileMode))
                    End If
                Next
            Case "cat"
                For Each p In paths
                    If Resolve(p, s.Cwd) = "/proc/partitions" Then
                        out.Append(Stick.Partitions())
                    ElseIf File.Exists(Host(p, s.Cwd)) Then
                        Dim text As String = File.ReadAllText(Host(p, s.Cwd)).Replace(vbCrLf, vbLf)
                        out.Append(If(text = "" OrElse text.EndsWith(vbLf), text, text & vbLf))
                    Else
                        say("cat: can't open '" & p & "': No such file or directory")
                    End If
                Next
            Case "mkdir"
                For Each p In paths
                    Dim target As String = Host(p, s.Cwd)
                    If File.Exists(target) OrElse Directory.Exists(target) Then
                        If Not flags.Contains("p") Then say("mkdir: can't create directory '" & p & "': File exists")
                    ElseIf Not flags.Contains("p") AndAlso Not Directory.Exists(Path.GetDirectoryName(target)) Then
                        say("mkdir: can't create directory '" & p & "': No such file or directory")
                    Else
                        Directory.CreateDirectory(target)
                    End If
                Next
            Case "rm"
                For Each p In paths
                    Dim target As String = Host(p, s.Cwd)
                    If Stick.Mounts.Any(Function(m) m(1) = Resolve(p, s.Cwd)) Then
                        say("rm: can't remove '" & p & "': Device or resource busy")
                    ElseIf Directory.Exists(target) Then
                        If flags.Contains("r") OrElse flags.Contains("R") Then Directory.Delete(target, True) Else say("rm: can't remove '" & p & "': Is a directory")
                    ElseIf File.Exists(target) Then
                        File.Delete(target)
                    ElseIf Not flags.Contains("f") Then
                        say("rm: can't remove '" & p & "': No such file or directory")
                    End If
                Next
            Case "ls"
                ' Flags are ignored, so ls -l lists bare names as ls does. No blank line separates
                ' the listings of several folders, unlike ls.
                If paths.Count = 0 Then paths.Add(".")
                For Each p In paths
                    Dim target As String = Host(p, s.Cwd)
                    If Directory.Exists(target) Then
                        If paths.Count > 1 Then say(p & ":")
                        For Each entry In Directory.GetFileSystemEntries(target).Select(Function(e) Path.GetFileName(e)).Where(Function(n) Not n.StartsWith(".")).OrderBy(Function(n) n, StringComparer.Ordinal)
                            say(entry)
                        Next
                    ElseIf File.Exists(target) Then
                        say(p)
                    Else
                        say("ls: " & p & ": No such file or directory")
                    End If
                Next
            Case "cd"
                Dim target As String = Resolve(If(paths.Count > 0, paths(0), "/"), s.Cwd)
                If Directory.Exists(Root & target) Then s.Cwd = target Else say("-sh: cd: can't cd to " & paths(0))
            Case "cp"
                For Each p In paths.Take(paths.Count - 1)
                    Dim target As String = Host(paths.Last(), s.Cwd)
                    If Directory.Exists(target) Then target = Path.Combine(target, Path.GetFileName(Resolve(p, s.Cwd)))
                    ' A folder given as source is reported as unable to stat, where cp without -r
                    ' says that it omits the directory. With -r, no folder is copied here.
                    If File.Exists(Host(p, s.Cwd)) Then File.Copy(Host(p, s.Cwd), target, True) Else say("cp: can't stat '" & p & "': No such file or directory")
                Next
            Case "tar"
                out.Append(Tar(a, s))
            Case "sh"
                If paths.Count = 0 OrElse Not File.Exists(Host(paths(0), s.Cwd)) Then
                    say("sh: can't open '" & paths.FirstOrDefault() & "'")
                Else
                    ' The script's arguments are not passed on, and a # after a command is not
                    ' stripped as a comment, unlike sh.
                    Dim script As New Session With {.Cwd = s.Cwd}
                    For Each line In File.ReadAllLines(Host(paths(0), s.Cwd))
                        If line.Trim() <> "" AndAlso Not line.TrimStart().StartsWith("#") Then out.Append(script.Run(line))
                    Next
                End If
            Case "echo"
                ' Options such as -n are printed as words, and the line still ends in LF, unlike
                ' echo -n.
                say(String.Join(" ", a))
            Case "ifconfig"
                Dim net As String = Address.Substring(0, Address.LastIndexOf("."c))
                say("eth0      Link encap:Ethernet  HWaddr " & HWaddr)
                say("          inet addr:" & Address & "  Bcast:" & net & ".255  Mask:255.255.255.0")
                say("          UP BROADCAST RUNNING MULTICAST  MTU:1500  Metric:1")
                say("")
                say("lo        Link encap:Local Loopback")
                say("          inet addr:127.0.0.1  Mask:255.0.0.0")
                say("          UP LOOPBACK RUNNING  MTU:16436  Metric:1")
            Case "route"
                say("Kernel IP routing table")
                say("Destination     Gateway         Genmask         Flags Metric Ref    Use Iface")
                say((Address.Substring(0, Address.LastIndexOf("."c)) & ".0").PadRight(16) & "*".PadRight(16) & "255.255.255.0   U     0      0        0 eth0")
                say("default".PadRight(16) & Gateway.PadRight(16) & "0.0.0.0         UG    0      0        0 eth0")
            Case "ping"
                Dim target As String = paths.LastOrDefault()
                Dim ip As IPAddress = Nothing
                If target Is Nothing OrElse Not IPAddress.TryParse(target, ip) Then
                    say("ping: bad address '" & target & "'")
                Else
                    ' Only the gateway and the receiver itself answer on its network.
                    Dim answers As Boolean = target = Gateway OrElse target = Address
                    say("PING " & target & " (" & target & "): 56 data bytes")
                    If answers Then say("64 bytes from " & target & ": seq=0 ttl=64 time=0.4 ms")
                    say("")
                    say("--- " & target & " ping statistics ---")
                    say("1 packets transmitted, " & If(answers, "1 packets received, 0%", "0 packets received, 100%") & " packet loss")
                End If
            Case "mount"
                out.Append(Stick.Mount(a, s.Cwd))
            Case "umount"
                out.Append(Stick.Umount(paths, s.Cwd))
            Case Else
                ' A program: by its path, or by its name in the receiver's /sbin and /bin.
                Dim program As String = If(name.Contains("/"c), Resolve(name, s.Cwd), {"/sbin/", "/bin/", "/usr/bin/"}.Select(Function(d) d & name).FirstOrDefault(Function(f) File.Exists(Root & f)))
                If program Is Nothing OrElse Not File.Exists(Root & program) Then
                    say("-sh: " & name & ": not found")
                ElseIf (File.GetUnixFileMode(Root & program) And UnixFileMode.UserExecute) = 0 Then
                    say("-sh: " & name & ": Permission denied")
                Else
                    out.Append(Tool(Path.GetFileName(program), a, s))
                End If
        End Select
        Return out.ToString()
    End Function

    ''' <summary>The receiver's tools and the ones the program uploads, run by name.</summary>
    Private Function Tool(name As String, a As List(Of String), s As Session) As String
        Select Case name
            Case "busybox"
                If a.Count = 0 Then Return "BusyBox stand-in: busybox APPLET ARGS" & vbLf
                If {"fdisk", "mkdosfs", "mkfs.ext3", "findfs"}.Contains(a(0)) Then Return Tool(a(0), a.Skip(1).ToList(), s)
                Return Exec(a, s)
            Case "fdisk"
                If a.FirstOrDefault() <> "/dev/sda" Then Return "fdisk: can't open '" & a.FirstOrDefault() & "': No such file or directory" & vbLf
                s.Fdisk = New Fdisk()
                Return ""
            Case "mkdosfs", "mkfs.ext3"
                Return Stick.Format(name, a)
            Case "findfs"
                Dim label As String = If(a.FirstOrDefault(), "")
                Dim found = If(label.StartsWith("LABEL="), Stick.Parts.FirstOrDefault(Function(p) p.Type <> "none" AndAlso p.Label = label.Substring(6)), Nothing)
                Return If(found Is Nothing, "findfs: unable to resolve '" & label & "'", "/dev/" & found.Name) & vbLf
            Case "irsend"
                If a.Any(Function(w) w.Contains("STAND_BY")) Then Processes.RemoveAll(Function(c) c = "./pvrmain" OrElse c = "STVID")
                Return ""
            Case "softusb2.sh"
                Return Softusb2.Run(a, s)
        End Select
        Return "-sh: " & name & ": cannot execute binary file" & vbLf
    End Function

    ''' <summary>tar -xzf ARCHIVE [-C DIR] and tar -czf ARCHIVE [-C DIR] PATH..., gzip'd for real.</summary>
    Private Function Tar(a As List(Of String), s As Session) As String
        If a.Count < 2 Then Return "tar: need -xzf or -czf and an archive" & vbLf
        Dim archive As String = Host(a(1), s.Cwd)
        Dim folder As String = s.Cwd
        Dim members As New List(Of String)
        For i = 2 To a.Count - 1
            If a(i) = "-C" AndAlso i + 1 < a.Count Then
                i += 1
                folder = Resolve(a(i), s.Cwd)
            Else
                members.Add(a(i))
            End If
        Next
        If Not Directory.Exists(Root & folder) Then Return "tar: can't change directory to '" & folder & "': No such file or directory" & vbLf
        If a(0).Contains("x"c) Then
            If Not File.Exists(archive) Then Return "tar: can't open '" & a(1) & "': No such file or directory" & vbLf
            Try
                Using gz As New GZipStream(File.OpenRead(archive), CompressionMode.Decompress)
                    TarFile.ExtractToDirectory(gz, Root & folder, True)
                End Using
            Catch ex As Exception When TypeOf ex Is InvalidDataException OrElse TypeOf ex Is FormatException
                Return "tar: invalid tar magic" & vbLf
            End Try
            Return ""
        End If
        For Each m In members
            If Not File.Exists(Path.Combine(Root & folder, m)) AndAlso Not Directory.Exists(Path.Combine(Root & folder, m)) Then Return "tar: " & m & ": No such file or directory" & vbLf
        Next
        Using gz As New GZipStream(File.Create(archive), CompressionLevel.Optimal), writer As New TarWriter(gz)
            For Each m In members
                Pack(writer, Path.Combine(Root & folder, m), m.TrimEnd("/"c))
            Next
        End Using
        Return ""
    End Function

    Private Sub Pack(writer As TarWriter, file As String, name As String)
        writer.WriteEntry(file, name)
        If Directory.Exists(file) Then
            For Each entry In Directory.GetFileSystemEntries(file).OrderBy(Function(n) n, StringComparer.Ordinal)
                Pack(writer, entry, name & "/" & Path.GetFileName(entry))
            Next
        End If
    End Sub

End Module
