Imports System.Reflection
Imports System.Threading
Imports MySqlConnector
Imports Xunit

' Each test drives Form1 as the program wires it, against the MariaDB of src/start-db.sh, on an X display
' with a window manager. Paths that end in End run the built program and answer it with xdotool.
Public Class Form1Tests
    Implements IDisposable
    ''' <summary>
    ''' Directory of the test binaries, holding the untouched sqldb.data, pw.file and info.rtf that
    ''' tests copy from to restore any file they alter.
    ''' </summary>
    Private Shared ReadOnly Here As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Texts that AnswerDialogs types into input dialogs, taken in order; WithForm adds one per
    ''' form, and Dequeue throws once the queue is empty.
    ''' </summary>
    Private ReadOnly Answers As New Queue(Of String)
    ''' <summary>
    ''' Texts of the message boxes AnswerDialogs closed, in the order seen; xUnit builds a new
    ''' instance for each test, so each test starts with both collections empty.
    ''' </summary>
    Private ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Set only by Launch; Dispose kills it if a test leaves it running.
    ''' </summary>
    Private Program As Process

    ''' <summary>
    ''' Runs once, before the first test of this class touches Form1.
    ''' </summary>
    Shared Sub New()
        ' Form1 reads its files beside the running exe, which in-process is the test host.
        For Each name In {"sqldb.data", "pw.file", "info.rtf"}
            ' Overwrite is on, so copies left beside the test host by an earlier run are replaced.
            File.Copy(Path.Combine(Here, name), Path.Combine(Application.StartupPath, name), True)
        Next
    End Sub

    <Fact>
    Sub StartUpWithTheRightPasswordShowsInfoAndStart()
        WithForm(Sub(form)
                     Assert.Contains("Press START", form.txtInfo.Text)
                     Assert.True(form.btnStart.Visible)
                     Assert.Equal("START", form.btnStart.Text)
                 End Sub)
        ' With the right password, startup shows no message box at all.
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Sub StartUpWithAWrongPasswordEndsAfterTheMessage()
        Launch()
        ' The wrong password is rejected with a window titled UsageMonitor, and the program must
        ' stay alive until that window is acknowledged.
        Answer("Password required!", "wrong")
        Xdo("search --sync --name ""^UsageMonitor$""")
        Assert.False(Program.HasExited)
        Answer("UsageMonitor")
        Assert.True(Program.WaitForExit(10000))
    End Sub

    <Fact>
    Sub StartRecordsInUseAndCountsUp()
        ' Resets the row to 0 first, so the 2 read after START can only come from the click.
        Db("UPDATE computers SET status = @status WHERE computer = @id", 0)
        WithForm(Sub(form)
                     form.btnStart.PerformClick()
                     ' Status reads the database directly, so this checks the write itself and not
                     ' only the buttons.
                     Assert.Equal(2, Status())
                     Assert.False(form.btnStart.Visible)
                     Assert.True(form.btnPause.Visible And form.btnStop.Visible)
                     Assert.Equal("00:00:00", form.lblTime.Text)
                     ' The first tick after START moves the clock from 00:00:00 to 00:00:01.
                     Assert.Equal("00:00:01", NextTick(form))
                 End Sub)
    End Sub

    <Fact>
    Sub PauseThenContinueRecordsOneThenTwoAndKeepsTheTime()
        WithForm(Sub(form)
                     form.btnStart.PerformClick()
                     ' One tick makes the paused time nonzero, so keeping it across CONTINUE can
                     ' be seen.
                     NextTick(form)
                     form.btnPause.PerformClick()
                     Assert.Equal(1, Status())
                     Assert.Equal("CONTINUE", form.btnStart.Text)
                     form.btnStart.PerformClick()
                     Assert.Equal(2, Status())
                     Assert.Equal("00:00:01", form.lblTime.Text)
                     ' The clock resumes from the paused 00:00:01 instead of restarting from zero.
                     Assert.Equal("00:00:02", NextTick(form))
                 End Sub)
    End Sub

    <Fact>
    Sub StopRecordsFreeAndShowsTheSessionTime()
        WithForm(Sub(form)
                     form.btnStart.PerformClick()
                     NextTick(form)
                     form.btnStop.PerformClick()
                     Assert.Equal(0, Status())
                     Assert.Equal("Last session time:" & vbCrLf & "00:00:01", form.lblTime.Text)
                 End Sub)
    End Sub

    <Fact>
    Sub ShutDownTakesOnlyTheAdministratorPassword()
        Launch()
        Answer("Password required!", "monitor")
        Xdo("search --sync --onlyvisible --name ""^START$""")
        ' Sets the row to 2 so the refused closes can be seen to leave it and the accepted one to
        ' clear it.
        Db("UPDATE computers SET status = @status WHERE computer = @id", 2)
        Xdo("key alt+F4")
        ' Return alone answers the first close with an empty password.
        Answer("Password required")
        Xdo("key alt+F4")
        Answer("Password required", "wrong")
        Answer("UsageMonitor")
        ' After the empty and the wrong password the program is still running a second later.
        Assert.False(Program.WaitForExit(1000))
        Assert.Equal(2, Status())
        Xdo("key alt+F4")
        ' Only this password ends the program, and closing writes 0 to the row.
        Answer("Password required", "shutdown")
        Assert.True(Program.WaitForExit(10000))
        Assert.Equal(0, Status())
    End Sub

    <Fact>
    Sub StartUpGoesOnWithoutInfoFileOrDatabase()
        Dim info = Path.Combine(Application.StartupPath, "info.rtf")
        Dim settings = Path.Combine(Application.StartupPath, "sqldb.data")
        File.Delete(info)
        File.WriteAllText(settings, File.ReadAllText(settings).Replace("127.0.0.1", "127.0.0.2"))
        Try
            WithForm(Sub(form)
                         Assert.StartsWith("Unable to open the file 'info.rtf'.", form.txtInfo.Text)
                         Assert.True(form.btnStart.Visible)
                     End Sub)
            ' The failed connect shows up as a message box, not as an exception, and the form
            ' still loads.
            Assert.Contains(Messages, Function(m) m.Contains("Unable to connect"))
        Finally
            File.Copy(Path.Combine(Here, "info.rtf"), info, True)
            File.Copy(Path.Combine(Here, "sqldb.data"), settings, True)
        End Try
    End Sub

    <Fact>
    Sub AFailedStatusChangeDoesNotBlockTheNextOne()
        Dim settings = Path.Combine(Application.StartupPath, "sqldb.data")
        ' Naming a column the table lacks makes every status update fail.
        File.WriteAllText(settings, File.ReadAllText(settings).Replace("StatusField=status", "StatusField=state"))
        Try
            WithForm(Sub(form)
                         form.btnStart.PerformClick()
                         form.btnPause.PerformClick()
                     End Sub)
            ' Two clicks give two messages, so the first failure did not stop the second update
            ' from being tried.
            Assert.Equal(2, Messages.Count)
            Assert.All(Messages, Sub(m) Assert.Contains("Unknown column 'state'", m))
        Finally
            File.Copy(Path.Combine(Here, "sqldb.data"), settings, True)
        End Try
    End Sub

    ' Loads a Form1 on a UI thread of its own, answering its InputBoxes with the database password and collecting
    ' the message boxes' texts, and runs body on it.
    Private Sub WithForm(body As Action(Of Form1))
        Answers.Enqueue("monitor")
        Dim failure As Exception = Nothing
        ' Form1 and the answering timer get a thread of their own; an exception there would not
        ' reach xUnit, so it is kept in failure and thrown again after Join.
        Dim ui As New Thread(Sub()
                                 ' A Windows.Forms timer ticks through the message loop of the
                                 ' thread that made it, so AnswerDialogs runs on the UI thread,
                                 ' also while a modal dialog pumps messages.
                                 Dim answerer As New Windows.Forms.Timer With {.Interval = 100}
                                 AddHandler answerer.Tick, AddressOf AnswerDialogs
                                 answerer.Start()
                                 Using form As New Form1()
                                     Try
                                         form.Show()
                                         body(form)
                                     Catch ex As Exception
                                         failure = ex
                                     End Try
                                 End Using
                                 answerer.Dispose()
                             End Sub)
        ' WinForms needs a single-threaded apartment.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        ' ToList takes a snapshot, because closing a dialog changes OpenForms during the loop;
        ' hidden forms and Form1 itself are skipped.
        For Each dialog In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Visible AndAlso Not TypeOf f Is Form1).ToList()
            ' A form with the private msgbox_text field, read by reflection, is taken as a message
            ' box; any other as an input dialog.
            Dim text = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text Is Nothing Then
                Dim controls = dialog.Controls.Cast(Of Control)()
                controls.OfType(Of TextBox)().First().Text = Answers.Dequeue()
                controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
            Else
                Messages.Add(CStr(text.GetValue(dialog)))
                dialog.Close()
            End If
        Next
    End Sub

    ' Lets the form's clock tick once, and returns what it then shows.
    Private Shared Function NextTick(form As Form1) As String
        Dim shown = form.lblTime.Text
        Dim watch = Stopwatch.StartNew()
        ' Leaves after a change of text or after 5 seconds; DoEvents lets the timer and painting
        ' run, since the caller is on the UI thread.
        While form.lblTime.Text = shown And watch.ElapsedMilliseconds < 5000
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return form.lblTime.Text
    End Function

    Private Sub Launch()
        Dim start As New ProcessStartInfo("mono", Path.Combine(Here, "UsageMonitor.exe")) With {.UseShellExecute = False}
        ' MONO_IOMAP=all makes Mono forgive case and separator differences in the program's file
        ' paths.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        Program = Process.Start(start)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Program IsNot Nothing AndAlso Not Program.HasExited Then Program.Kill()
    End Sub

    ' Answers the window of that title, giving it the text where there is one, then Return.
    Private Shared Sub Answer(title As String, Optional text As String = "")
        ' The search matches the whole window name and blocks until it exists; activating it sends
        ' the typed keys to that window.
        Xdo("search --sync --name ""^" & title & "$"" windowactivate --sync")
        If text <> "" Then Xdo("type " & text)
        Xdo("key Return")
    End Sub

    Private Shared Sub Xdo(arguments As String)
        Using xdotool = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False})
            ' A --sync search that never matches would hang, so the test fails after 15 seconds
            ' with the arguments shown.
            Assert.True(xdotool.WaitForExit(15000), "xdotool waited in vain: " & arguments)
        End Using
        ' Gives the program time to react before the next step.
        Thread.Sleep(300)
    End Sub

    Private Shared Function Status() As Integer
        Return CInt(Db("SELECT status FROM computers WHERE computer = @id"))
    End Function

    Private Shared Function Db(sql As String, Optional status As Integer = 0) As Object
        ' Every call binds @id to this machine's name and @status to the given value; for an
        ' UPDATE the scalar result is unused.
        Using connection As New MySqlConnection("Server=localhost;Database=usagemonitor;User Id=usagemonitor;Password=monitor")
            connection.Open()
            Using command As New MySqlCommand(sql, connection)
                command.Parameters.AddWithValue("@id", Environment.MachineName)
                command.Parameters.AddWithValue("@status", status)
                Return command.ExecuteScalar()
            End Using
        End Using
    End Function
End Class
