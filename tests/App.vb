Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program as a user runs it: started through My.Application on a thread of its own, from "/"
''' as its start command does, with its dialogs answered from a timer on that thread.
''' </summary>
Public Class App
    Implements IDisposable

    ''' <summary>
    ''' (text the dialog holds, answer), first match wins: a button of a message box, the text typed
    ''' into an input box, or the file chosen in the file dialog; Nothing cancels. A message box with
    ''' no rule gets OK or Yes, an input box OK on its own text, the file dialog Cancel. A rule is
    ''' used up when a later one holds the same text, so that those answer in turn.
    ''' </summary>
    Public ReadOnly Rules As New List(Of KeyValuePair(Of String, String))
    ''' <summary>The text of every dialog answered, in order.</summary>
    Public ReadOnly Seen As New List(Of String)
    Public Main As SCmini
    Private ReadOnly ui As Thread
    Private answering As Boolean
    Private closed As Boolean
    ''' <summary>Forms that earlier runs left among the open forms; they are not this run's.</summary>
    Private ReadOnly stale As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()

    Public Shared ReadOnly Folder As String = Path.GetDirectoryName(New Uri(GetType(SCmini).Assembly.CodeBase).LocalPath)

    Public Sub New()
        Directory.SetCurrentDirectory("/")
        ui = New Thread(Sub() Softusb2_lite.My.MyProject.Application.Run(New String() {}))
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Main = WaitFor(Of SCmini)()
        Main.Invoke(Sub()
                        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
                        AddHandler timer.Tick, AddressOf Answer
                        timer.Start()
                    End Sub)
    End Sub

    Public Sub Reply(text As String, answer As String)
        Rules.Add(New KeyValuePair(Of String, String)(text, answer))
    End Sub

    ''' <summary>A visible form of the program's of type T, once it is shown.</summary>
    Public Function WaitFor(Of T As Form)(Optional seconds As Integer = 60) As T
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do
            Dim found As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible AndAlso f.IsHandleCreated AndAlso Not stale.Contains(f))
            If found IsNot Nothing Then
                ' Returns once the thread has finished showing it.
                found.Invoke(New Action(Sub() Return))
                Return found
            End If
            If Now > deadline Then Throw New TimeoutException(GetType(T).Name & " not shown")
            Thread.Sleep(100)
        Loop
    End Function

    ''' <summary>Runs an action on the program's thread, as a click does, and waits till it ends.</summary>
    Public Sub Run(action As Action, Optional seconds As Integer = 900)
        Dim done As IAsyncResult = Main.BeginInvoke(action)
        If Not done.AsyncWaitHandle.WaitOne(seconds * 1000) Then Throw New TimeoutException("still running; dialogs: " & String.Join(" | ", Seen))
        Main.EndInvoke(done)
    End Sub

    ''' <summary>Waits till a condition, checked on the program's thread, holds.</summary>
    Public Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim deadline As Date = Now.AddSeconds(seconds)
        Dim met As Boolean = False
        Do Until met
            If Now > deadline Then Throw New TimeoutException("condition not met")
            Thread.Sleep(200)
            Run(Sub() met = condition())
        Loop
    End Sub

    ''' <summary>Starts an action on the program's thread without waiting, for one that opens a dialog.</summary>
    Public Sub Start(action As Action)
        Main.BeginInvoke(action)
    End Sub

    Public Function Ended(Optional seconds As Integer = 10) As Boolean
        Return ui.Join(seconds * 1000)
    End Function

    Private Function Pick(text As String, ByRef answer As String) As Boolean
        For Each rule In Rules
            If text IsNot Nothing AndAlso text.Contains(rule.Key) Then
                answer = rule.Value
                If Rules.FindLastIndex(Function(r) r.Key = rule.Key) > Rules.IndexOf(rule) Then Rules.Remove(rule)
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub Answer(sender As Object, e As EventArgs)
        If answering OrElse closed Then Return
        answering = True
        Try
            For Each f As Form In Application.OpenForms.Cast(Of Form)().Except(stale).ToList()
                If Not f.Visible OrElse f.InvokeRequired Then Continue For
                Dim buttons = Controls(f).OfType(Of Button)().ToList()
                Dim reply As String = Nothing
                If f.GetType().Name = "MessageBoxForm" Then
                    Dim text As String = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                    Seen.Add(text)
                    If Not Pick(text, reply) Then reply = If(buttons.Any(Function(b) b.Text = "OK"), "OK", "Yes")
                    buttons.First(Function(b) b.Text = reply).PerformClick()
                ElseIf f.GetType().Name = "DialogForm" Then
                    Seen.Add(f.Text)
                    Pick(f.Text, reply)
                    If reply Is Nothing Then
                        buttons.First(Function(b) b.Text = "Cancel").PerformClick()
                    Else
                        Controls(f).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = reply
                        buttons.First(Function(b) b.Text = "Open").PerformClick()
                    End If
                ElseIf f.GetType() Is GetType(Form) Then
                    Dim prompt As String = Controls(f).OfType(Of Label)().First().Text
                    Seen.Add(prompt)
                    Dim box As TextBox = Controls(f).OfType(Of TextBox)().First()
                    If Not Pick(prompt, reply) Then reply = box.Text
                    If reply Is Nothing Then
                        buttons.First(Function(b) b.Text = "Cancel").PerformClick()
                    Else
                        box.Text = reply
                        buttons.First(Function(b) b.Text = "OK").PerformClick()
                    End If
                End If
            Next
        Finally
            answering = False
        End Try
    End Sub

    Private Shared Function Controls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(Controls(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        closed = True
        If ui.IsAlive Then
            Main.BeginInvoke(Sub() Application.ExitThread())
            ui.Join(10000)
        End If
    End Sub

    ''' <summary>Forgets what earlier runs left in HKCU\SCmini, then sets the given values.</summary>
    Public Shared Sub Registry(ParamArray values() As String)
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("SCmini", False)
        For i = 0 To values.Length - 2 Step 2
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\SCmini", values(i), values(i + 1))
        Next
    End Sub

End Class
