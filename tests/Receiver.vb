Imports System.Diagnostics
Imports System.Threading

''' <summary>
''' The stand-in receiver (stubs/Receiver), started on 127.0.0.2 over a new root folder, with its
''' stick beside it; the stick's partition table may be given as lines "sdaN FIRST LAST TYPE LABEL".
''' </summary>
Public Class Receiver
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "scmini-" & Guid.NewGuid().ToString("N"), "root")
    Private ReadOnly process As Process

    Public Sub New(running As Boolean, ParamArray table() As String)
        Directory.CreateDirectory(Stick)
        If table.Length > 0 Then File.WriteAllLines(Path.Combine(Stick, "table"), table)
        Dim top As String = App.Folder
        Do Until Directory.Exists(Path.Combine(top, "stubs", "Receiver"))
            top = Path.GetDirectoryName(top)
        Loop
        Dim dll As String = Path.Combine(top, "stubs", "Receiver", "bin", "Debug", "net10.0", "Receiver.dll")
        process = Process.Start(New ProcessStartInfo("dotnet", """" & dll & """ --root """ & Root & """" & If(running, " --running", "")) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim ready As String = process.StandardOutput.ReadLine()
        If ready Is Nothing OrElse Not ready.StartsWith("ready") Then Throw New InvalidOperationException("stand-in receiver did not start: " & ready)
        ' It prints each command line it runs; those are read off so that it never waits to print.
        Dim reading As New Thread(Sub() process.StandardOutput.ReadToEnd()) With {.IsBackground = True}
        reading.Start()
    End Sub

    Public ReadOnly Property Stick As String
        Get
            Return Root & ".stick"
        End Get
    End Property

    ''' <summary>The folder that holds partition n's files.</summary>
    Public Function Part(n As Integer) As String
        Return Path.Combine(Stick, "sda" & n)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        process.Kill()
        process.WaitForExit()
        Directory.Delete(Path.GetDirectoryName(Root), True)
    End Sub

    ''' <summary>
    ''' Puts on partition 1 what an install leaves: the boot tools from the program's files folder
    ''' with the given settings, the images and archives folders, and the given (path, text) files.
    ''' </summary>
    Public Sub Installed(settings As String(), ParamArray files() As String)
        Dim tools As String = Path.Combine(Part(1), "softusb2")
        Directory.CreateDirectory(tools)
        Directory.CreateDirectory(Path.Combine(Part(1), "images"))
        Directory.CreateDirectory(Path.Combine(Part(1), "archives"))
        Tar("-xzf """ & Path.Combine(App.Folder, "files", "softusb2.tar.gz") & """ -C """ & tools & """")
        File.WriteAllLines(Path.Combine(tools, "softusb2.conf"), settings)
        Write(Part(1), files)
    End Sub

    Private Shared Sub Write(folder As String, files() As String)
        For i = 0 To files.Length - 2 Step 2
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(folder, files(i))))
            File.WriteAllText(Path.Combine(folder, files(i)), files(i + 1))
        Next
    End Sub

    Private Shared Sub Tar(arguments As String)
        Process.Start(New ProcessStartInfo("tar", arguments) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    ''' <summary>A gzip'd tar named name, of a few hundred bytes, holding the given (path, text) files.</summary>
    Public Shared Function Archive(name As String, ParamArray files() As String) As String
        ' The program takes the version from the first four digits after the last "\", which under
        ' Mono is the whole path, so the folder's name has none.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "scmini-archive-" & String.Concat(Guid.NewGuid().ToString("N").Select(Function(c) ChrW(AscW("g"c) + AscW(c) Mod 16))))
        Directory.CreateDirectory(Path.Combine(folder, "content"))
        Write(Path.Combine(folder, "content"), files)
        Dim archived As String = Path.Combine(folder, name)
        Tar("-czf """ & archived & """ -C """ & Path.Combine(folder, "content") & """ .")
        Return archived
    End Function

End Class
