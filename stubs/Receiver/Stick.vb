' Stand-in receiver: the virtual USB stick /dev/sda, plugged in from the start. Its partition table
' and each partition's type and label are kept in the stick's folder (file "table", a line
' "sdaN FIRST LAST TYPE LABEL" a partition, "-" for no label), with a folder of its own per
' partition that holds its files. A mount puts a link to that folder at the mount point.
Imports System.IO

Public Class Partition
    Public Number As Integer
    Public First As Integer
    Public Last As Integer
    Public Type As String = "none"
    Public Label As String = ""

    Public ReadOnly Property Name As String
        Get
            Return "sda" & Number
        End Get
    End Property

    Public ReadOnly Property Folder As String
        Get
            Return Path.Combine(Stick.Folder, Name)
        End Get
    End Property
End Class

Module Stick

    Public Folder As String
    ''' <summary>An 8 GB stick of 1 MB cylinders.</summary>
    Public Const Cylinders As Integer = 8000
    Public Parts As New List(Of Partition)
    ''' <summary>Mounted partitions as {device, mount point, type}, in mount order.</summary>
    Public Mounts As New List(Of String())

    Sub Load(stickFolder As String)
        Folder = stickFolder
        Directory.CreateDirectory(Folder)
        Dim table As String = Path.Combine(Folder, "table")
        If Not File.Exists(table) Then Return
        For Each line In File.ReadAllLines(table).Where(Function(l) l.Trim() <> "")
            Dim f = line.Split(" "c)
            Parts.Add(New Partition With {.Number = CInt(f(0).Substring(3)), .First = CInt(f(1)), .Last = CInt(f(2)), .Type = f(3), .Label = If(f(4) = "-", "", f(4))})
            Directory.CreateDirectory(Parts.Last().Folder)
        Next
    End Sub

    Private Sub Save()
        File.WriteAllLines(Path.Combine(Folder, "table"), Parts.Select(Function(p) p.Name & " " & p.First & " " & p.Last & " " & p.Type & " " & If(p.Label = "", "-", p.Label)))
    End Sub

    Private Function Find(device As String) As Partition
        Return Parts.FirstOrDefault(Function(p) "/dev/" & p.Name = device)
    End Function

    Private Sub Empty(p As Partition)
        If Directory.Exists(p.Folder) Then Directory.Delete(p.Folder, True)
        Directory.CreateDirectory(p.Folder)
    End Sub

    ''' <summary>The table fdisk writes: a partition that stays where it was keeps its file system.</summary>
    Sub Write(table As List(Of Partition))
        For Each old In Parts.Where(Function(o) Not table.Any(Function(p) p.Number = o.Number AndAlso p.First = o.First AndAlso p.Last = o.Last))
            If Directory.Exists(old.Folder) Then Directory.Delete(old.Folder, True)
        Next
        For Each p In table
            Dim old = Parts.FirstOrDefault(Function(o) p.Number = o.Number AndAlso p.First = o.First AndAlso p.Last = o.Last)
            If old IsNot Nothing Then
                p.Type = old.Type
                p.Label = old.Label
            Else
                Empty(p)
            End If
        Next
        Parts = table.OrderBy(Function(p) p.Number).ToList()
        Save()
    End Sub

    Function Partitions() As String
        Dim text As String = "major minor  #blocks  name" & vbLf & vbLf & "   8        0 " & (Cylinders * 1024).ToString().PadLeft(10) & " sda" & vbLf
        For Each p In Parts
            text &= "   8 " & p.Number.ToString().PadLeft(8) & " " & ((p.Last - p.First + 1) * 1024).ToString().PadLeft(10) & " " & p.Name & vbLf
        Next
        Return text
    End Function

    ''' <summary>mkdosfs [-n LABEL] DEV and mkfs.ext3 DEV [-L LABEL] [-b SIZE]: a format empties it.</summary>
    Function Format(tool As String, a As List(Of String)) As String
        Dim label As String = ""
        Dim device As String = Nothing
        For i = 0 To a.Count - 1
            If (a(i) = "-n" OrElse a(i) = "-L") AndAlso i + 1 < a.Count Then
                i += 1
                label = a(i)
            ElseIf a(i) = "-b" Then
                ' The value after -b is skipped and has no effect here, unlike mke2fs, which
                ' builds the file system with the block size it is given.
                i += 1
            ElseIf Not a(i).StartsWith("-") Then
                device = a(i)
            End If
        Next
        Dim p As Partition = Find(device)
        If p Is Nothing Then Return tool & ": can't open '" & device & "': No such file or directory" & vbLf
        If Mounts.Any(Function(m) m(0) = device) Then Return tool & ": " & device & " is mounted; will not make a filesystem here!" & vbLf
        p.Type = If(tool = "mkdosfs", "vfat", "ext3")
        p.Label = label
        Empty(p)
        Save()
        If p.Type = "vfat" Then Return "mkdosfs 2.11 (12 Mar 2005)" & vbLf
        Return "mke2fs 1.41.14 (22-Dec-2010)" & vbLf & "Filesystem label=" & label & vbLf & "Writing inode tables: done" & vbLf & "Creating journal (8192 blocks): done" & vbLf & "Writing superblocks and filesystem accounting information: done" & vbLf
    End Function

    ''' <summary>mount alone lists the mounts; mount DEV DIR [-t TYPE] shows the partition's files at DIR.</summary>
    Function Mount(a As List(Of String), cwd As String) As String
        Dim type As String = Nothing
        Dim named As New List(Of String)
        For i = 0 To a.Count - 1
            If a(i) = "-t" AndAlso i + 1 < a.Count Then
                i += 1
                type = a(i)
            ElseIf a(i) = "-o" Then
                i += 1
            Else
                named.Add(a(i))
            End If
        Next
        If named.Count < 2 Then
            Return "rootfs on / type rootfs (rw)" & vbLf & "proc on /proc type proc (rw)" & vbLf & String.Concat(Mounts.Select(Function(m) m(0) & " on " & m(1) & " type " & m(2) & " (rw)" & vbLf))
        End If
        Dim device As String = named(0)
        Dim point As String = Shell.Resolve(named(1), cwd)
        Dim failed = Function(why As String) "mount: mounting " & device & " on " & named(1) & " failed: " & why & vbLf
        Dim p As Partition = Find(device)
        Dim target As String = Root & point
        If p Is Nothing OrElse Not Directory.Exists(target) Then Return failed("No such file or directory")
        If p.Type = "none" OrElse (type IsNot Nothing AndAlso type <> p.Type) Then Return failed("Invalid argument")
        If Mounts.Any(Function(m) m(1) = point) OrElse Directory.EnumerateFileSystemEntries(target).Any() Then Return failed("Device or resource busy")
        Directory.Delete(target)
        Directory.CreateSymbolicLink(target, p.Folder)
        Mounts.Add({device, point, p.Type})
        Return ""
    End Function

    ''' <summary>umount [-f] DIR, or the device mounted there.</summary>
    Function Umount(paths As List(Of String), cwd As String) As String
        Dim named As String = paths.LastOrDefault()
        Dim m = Mounts.FirstOrDefault(Function(x) named IsNot Nothing AndAlso (x(1) = Shell.Resolve(named, cwd) OrElse x(0) = named))
        If m Is Nothing Then Return "umount: can't umount " & named & ": Invalid argument" & vbLf
        File.Delete(Root & m(1))
        Directory.CreateDirectory(Root & m(1))
        Mounts.Remove(m)
        Return ""
    End Function

End Module

''' <summary>fdisk DEV, answering the keys typed while it runs, until w or q.</summary>
Public Class Fdisk
    Private ReadOnly table As List(Of Partition) = Stick.Parts.Select(Function(p) New Partition With {.Number = p.Number, .First = p.First, .Last = p.Last}).ToList()
    Private stage As String = "command"
    Private adding As Partition
    Public Done As Boolean

    Private ReadOnly Property Free As Integer
        Get
            Return If(table.Count = 0, 1, table.Max(Function(p) p.Last) + 1)
        End Get
    End Property

    Public Function Prompt() As String
        Select Case stage
            Case "number" : Return "Partition number (1-4): "
            Case "first" : Return "First cylinder (" & Free & "-" & Cylinders & ", default " & Free & "): "
            Case "last" : Return "Last cylinder or +size or +sizeM or +sizeK (" & adding.First & "-" & Cylinders & ", default " & Cylinders & "): "
            Case "type" : Return ""
        End Select
        Return "Command (m for help): "
    End Function

    Public Function Key(line As String) As String
        line = line.Trim()
        Select Case stage
            Case "type"
                ' Only p moves on from this stage; e, for an extended partition, leaves fdisk here
                ' with an empty prompt, unlike fdisk, which goes on to add an extended partition.
                If line = "p" Then stage = "number"
            Case "number"
                Dim n As Integer
                If Not Integer.TryParse(line, n) OrElse n < 1 OrElse n > 4 Then Return "Value is out of range" & vbLf
                If table.Any(Function(p) p.Number = n) Then
                    stage = "command"
                    Return "Partition " & n & " is already defined.  Delete it before re-adding it." & vbLf
                End If
                adding = New Partition With {.Number = n}
                stage = "first"
            Case "first"
                adding.First = If(line = "", Free, CInt(Val(line)))
                If adding.First < Free OrElse adding.First > Cylinders Then Return "Value is out of range" & vbLf
                stage = "last"
            Case "last"
                Dim last As Integer = Cylinders
                If line.StartsWith("+") Then
                    last = adding.First + CInt(Val(line.Substring(1)) * If(line.EndsWith("K"), 1 / 1024, 1)) - 1
                ElseIf line <> "" Then
                    last = CInt(Val(line))
                End If
                If last < adding.First OrElse last > Cylinders Then Return "Value is out of range" & vbLf
                adding.Last = last
                table.Add(adding)
                stage = "command"
            Case Else
                Select Case line
                    Case "o"
                        table.Clear()
                        Return "Building a new DOS disklabel." & vbLf
                    Case "n"
                        stage = "type"
                        Return "Command action" & vbLf & "   e   extended" & vbLf & "   p   primary partition (1-4)" & vbLf
                    Case "w"
                        Stick.Write(table)
                        Done = True
                        Return "The partition table has been altered!" & vbLf & vbLf & "Calling ioctl() to re-read partition table." & vbLf & "Syncing disks." & vbLf
                    Case "q"
                        Done = True
                    Case ""
                    ' Every other command is unknown here, including d for delete and m for help,
                    ' unlike fdisk, which deletes a partition or prints its list of commands.
                    Case Else
                        Return line & ": unknown command" & vbLf
                End Select
        End Select
        Return ""
    End Function
End Class
