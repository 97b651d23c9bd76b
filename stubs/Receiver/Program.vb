' Stand-in for the satellite receiver that SCmini prepares: a device, not rebuilt. It answers the
' program's telnet (port 23) and FTP (port 21) over a folder that is the receiver's "/", with a
' virtual USB stick (/dev/sda) kept beside that folder. Only what the program sends is modelled.
'
' Arguments: --address A (default 127.0.0.2, never 127.0.0.1), --root DIR (the receiver's "/"),
' --gateway G (the default route), --running (the receiver runs until the standby relay command).
Imports System.IO
Imports System.Threading

Module Program

    Public Address As String = "127.0.0.2"
    Public Root As String = Path.Combine(Path.GetTempPath(), "receiver")
    Public Gateway As String = "127.0.0.254"
    Public Const HWaddr As String = "00:1D:EC:12:34:56"
    ''' <summary>Serializes commands of all telnet sessions: they share the stick and the processes.</summary>
    Public ReadOnly Busy As New Object

    Sub Main(args As String())
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--address" : i += 1 : Address = args(i)
                Case "--root" : i += 1 : Root = args(i)
                Case "--gateway" : i += 1 : Gateway = args(i)
                Case "--running" : Shell.Processes.AddRange({"./pvrmain", "STVID"})
            End Select
        Next
        Root = Path.GetFullPath(Root).TrimEnd("/"c)
        For Each folder In {"tmp", "var", "data/bin", "sbin", "STORAGE/USB1", "STORAGE/USB2"}
            Directory.CreateDirectory(Path.Combine(Root, folder))
        Next
        ' The receiver's own tools; the uploaded ones (findfs, busybox, ...) come from the program.
        For Each tool In {"sbin/fdisk", "sbin/mkdosfs", "data/bin/irsend"}
            File.WriteAllText(Path.Combine(Root, tool), "stand-in: the receiver's own " & Path.GetFileName(tool) & ", run by the stand-in" & vbLf)
            File.SetUnixFileMode(Path.Combine(Root, tool), CType(&O755, UnixFileMode))
        Next
        Stick.Load(Root & ".stick")
        Ftp.Start()
        Telnet.Start()
        Console.WriteLine("ready " & Address & " " & Root)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
