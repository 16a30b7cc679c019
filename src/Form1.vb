Imports VB = Microsoft.VisualBasic
Imports Sys = System
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.IO
Imports System.Security.Cryptography


Partial Public Class Form1

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

    Private WithEvents _Timer As System.Windows.Forms.Timer
    Private timeElapsed As TimeSpan
    Private Paused As Boolean = False
    Private Stopped As Boolean = False

    Private mySQLCon As OleDbConnection
    Private mySQLDa As OleDbDataAdapter
    Private mySQLCmd As OleDbCommand

    Private serverName As String
    Private databaseName As String
    Private tableName As String
    Private fieldName As String
    Private uniqueID As String
    Private userName As String
    Private passWord As String

    ''' <summary>
    ''' The database setup runs first, so the password prompt and the connection test happen before
    ''' the timer is created and the full-screen layout is shown.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sr As StreamReader
        InitializeDatabase()
        _Timer = New System.Windows.Forms.Timer
        _Timer.Interval = 1000
        ' The timer is only created here; it starts counting when Start is clicked.
        timeElapsed = New TimeSpan(0)

        KeyPreview = True

        Try
            sr = New StreamReader(Application.StartupPath + "\info.rtf")
            txtInfo.Rtf = sr.ReadToEnd

        Catch ex As Exception
            txtInfo.Text = "Unable to open the file 'info.rtf'." + vbCrLf + ex.Message

        Finally
            ' If the StreamReader constructor throws, sr stays Nothing, so this guard keeps the
            ' Finally block from failing.
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try

        ' At launch both Paused and Stopped are False, so Maximize shows a START button and hides
        ' the time label.
        Maximize()
    End Sub

    ''' <summary>
    ''' The connection is opened and closed at once only to test the settings; on failure the error
    ''' is shown but the program keeps running.
    ''' </summary>
    Private Sub InitializeDatabase()
        ReadServerData()

        Try
            ' By now passWord holds the typed plain-text password, because ReadServerData replaced
            ' the stored hash after a match.
            mySQLCon = New OleDbConnection("Provider=MySQLProv;Data Source=" + Me.serverName + ";Initial Catalog=" + Me.databaseName + ";User Id=" + Me.userName + ";Password=" + Me.passWord + ";")
            mySQLCon.Open()
            mySQLCon.Close()

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' sqldb.data must have at least seven lines in a fixed order, each with the prefix that is
    ''' stripped below. passWord first holds the stored hash and is then overwritten with the user's
    ''' input.
    ''' </summary>
    Private Sub ReadServerData()
        Dim sr As StreamReader
        Dim CryptoServiceProvider As MD5CryptoServiceProvider
        Dim bytInput(), bytValue() As Byte
        Dim byt As Byte
        Dim outString As String
        Dim pword As String

        Try
            sr = New StreamReader(Application.StartupPath + "\sqldb.data")
            Dim dataLines As String()
            ' Line feeds are removed and the text is split on carriage returns, so CRLF and
            ' CR-only files both give one entry per line. With fewer than seven lines the indexing
            ' below throws, and the outer Catch reports it.
            dataLines = sr.ReadToEnd.Replace(ChrW(10), "").Split(ChrW(13))
            serverName = dataLines(0).Replace("Server=", "")
            databaseName = dataLines(1).Replace("Database=", "")
            tableName = dataLines(2).Replace("Table=", "")
            fieldName = dataLines(3).Replace("StatusField=", "")
            uniqueID = dataLines(4).Replace("IDField=", "")
            userName = dataLines(5).Replace("User=", "")
            passWord = dataLines(6).Replace("Password=", "").ToUpper

            pword = InputBox("Please enter the database password:", "Password required!")

            Try
                ' Obtain the hash
                CryptoServiceProvider = New MD5CryptoServiceProvider()
                bytInput = System.Text.Encoding.UTF8.GetBytes(pword)
                bytValue = CryptoServiceProvider.ComputeHash(bytInput)

                ' Translate obtained hashvalue to a standard string
                For Each byt In bytValue
                    ' Hex adds no leading zero. For example, byte 10 gives "A" and not "0A", so
                    ' the stored hash must be built the same way to match.
                    outString = outString + Hex(byt)
                Next

                ' On a mismatch End stops the whole process. On a match the hash is replaced by
                ' the typed password for use in the connection string.
                If outString.ToUpper <> passWord.ToUpper Then
                    MsgBox("Incorrect password!", MsgBoxStyle.Critical)
                    End
                Else
                    passWord = pword
                End If

            Catch ex As Exception
                MsgBox(ex.Message)

            Finally
                If Not CryptoServiceProvider Is Nothing Then
                    CryptoServiceProvider = Nothing
                End If
            End Try

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)

        Finally
            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Valid states are 0 (stopped or closing), 1 (paused) and 2 (running); other values are
    ''' ignored. The row is chosen by this machine's name. OleDb binds ? placeholders by position,
    ''' so the parameters must be added in the order of the placeholders.
    ''' </summary>
    Private Sub ChangeUsageState(ByVal state As Integer)
        If state < 0 Or state > 2 Then Exit Sub

        Try
            mySQLDa = New OleDbDataAdapter
            mySQLCmd = New OleDbCommand("UPDATE [" + Me.tableName + "] SET [" + Me.fieldName + "] = ? WHERE [" + Me.uniqueID + "] = ?", mySQLCon)
            mySQLCmd.Parameters.Add("@STATUS", OleDbType.Integer).Value = state
            mySQLCmd.Parameters.Add("@ID", OleDbType.VarChar).Value = Environment.MachineName
            mySQLCon.Open()
            mySQLDa.UpdateCommand = mySQLCmd
            mySQLDa.UpdateCommand.ExecuteNonQuery()

        Catch ex As Exception
            MsgBox(ex.Message)

        Finally
            ' The connection is closed after every update so that the next call can Open it again.
            If Not mySQLCon Is Nothing Then
                mySQLCon.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A paused session resumes with its elapsed time kept; otherwise the counter and the label are
    ''' reset to 00:00:00.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        If Paused Then
            Paused = False
        Else
            timeElapsed = New TimeSpan(0)
            lblTime.Font = New Font("Verdana", 12, FontStyle.Bold, GraphicsUnit.Point)
            lblTime.Text = String.Format("{0}:{1}:{2}", VB.Format(timeElapsed.Hours, "00"), VB.Format(timeElapsed.Minutes, "00"), VB.Format(timeElapsed.Seconds, "00"))
        End If

        ' State 2 is written both on a fresh start and on a resume.
        ChangeUsageState(2)

        _Timer.Start()
        Minimize()
    End Sub

    Private Sub Maximize()
        Location = New Point(0, 0)
        Size = Screen.PrimaryScreen.Bounds.Size
        TopMost = True
        ' Centres the button horizontally at three quarters of the screen height. For example, on
        ' a 1920x1080 screen with a 100x30 button: X = 960 - 50 = 910 and Y = 810 - 15 = 795.
        btnStart.Location = New Point(Size.Width / 2 - btnStart.Size.Width / 2, Size.Height / 4 * 3 - btnStart.Size.Height / 2)
        btnStart.Visible = True
        txtInfo.Visible = True
        btnPause.Visible = False
        btnStop.Visible = False

        txtInfo.Location = New Point(40, 40)
        ' The text box starts at (40,40) and reaches down to 8 pixels above the button.
        txtInfo.Size = New Size(Size.Width - 80, btnStart.Location.Y - 48)

        lblTime.Location = New Point(btnStart.Location.X, btnStart.Location.Y + btnStart.Size.Height + 4)
        ' The time label stays hidden only when no session has been paused or stopped yet.
        lblTime.Visible = Paused Or Stopped
        btnStart.Text = VB.IIf(Paused, "CONTINUE", "START")
        If Stopped Then
            lblTime.Font = New Font("Verdana", 8, FontStyle.Bold, GraphicsUnit.Point)
            lblTime.Text = String.Format("Last session time:" + vbCrLf + "{0}:{1}:{2}", VB.Format(timeElapsed.Hours, "00"), VB.Format(timeElapsed.Minutes, "00"), VB.Format(timeElapsed.Seconds, "00"))
        End If

    End Sub


    ''' <summary>
    ''' Shrinks the form to a strip holding Pause, Stop and the time label, placed in the
    ''' bottom-right corner. The height comes from WorkingArea, so the strip sits above the taskbar.
    ''' </summary>
    Private Sub Minimize()
        Size = New Size(14 + btnPause.Size.Width + btnStop.Size.Width, btnPause.Size.Height + 12 + lblTime.Size.Height)
        Location = New Point(Screen.PrimaryScreen.Bounds.Size.Width - Size.Width - 4, Screen.PrimaryScreen.WorkingArea.Size.Height - Size.Height - 4)

        TopMost = False
        btnStart.Visible = False
        txtInfo.Visible = False

        btnPause.Location = New Point(4, 4)
        btnPause.Visible = True
        btnStop.Location = New Point(8 + btnPause.Size.Width, 4)
        btnStop.Visible = True

        lblTime.Location = New Point(4, btnPause.Size.Height + 8)
        lblTime.Visible = True
    End Sub

    ''' <summary>
    ''' Closing needs the admin password. An empty answer, which is also what Cancel returns, keeps
    ''' the form open.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Dim answer As String
        Dim CryptoServiceProvider As MD5CryptoServiceProvider
        Dim bytInput(), bytValue() As Byte
        Dim byt As Byte
        Dim outString As String
        Dim sr As StreamReader
        Dim line As String

        ' TopMost is turned off so the input box can appear above this full-screen form, then
        ' turned back on.
        TopMost = False
        answer = InputBox("Please enter the password for shutting down Usage Monitor:", "Password required")
        TopMost = True
        If answer.Length = 0 Then
            e.Cancel = True
            Exit Sub
        End If

        Try
            ' Obtain the hash
            CryptoServiceProvider = New MD5CryptoServiceProvider()
            bytInput = System.Text.Encoding.UTF8.GetBytes(answer)
            bytValue = CryptoServiceProvider.ComputeHash(bytInput)

            ' Translate obtained hashvalue to a standard string
            For Each byt In bytValue
                outString = outString + Hex(byt)
            Next

            ' Compare to admin hash
            sr = New StreamReader(Application.StartupPath + "\pw.file")
            line = sr.ReadLine

            ' The password is hashed in the same way as at startup and compared with the first
            ' line of pw.file.
            If outString.ToUpper() <> line.ToUpper Then
                MsgBox("Incorrect password!", MsgBoxStyle.Critical)
                e.Cancel = True
                Exit Sub
            End If

            ' The machine is marked as stopped before End terminates the process.
            ChangeUsageState(0)

            End

        Catch ex As Exception
            ' Any failure, including a missing pw.file, cancels the close.
            MsgBox(ex.Message)
            e.Cancel = True

        Finally
            If Not CryptoServiceProvider Is Nothing Then
                CryptoServiceProvider = Nothing
            End If

            If Not sr Is Nothing Then
                sr.Close()
            End If
        End Try
    End Sub

    Private Sub _Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles _Timer.Tick
        ' Each tick adds one second. Only the Hours component is shown, so 25 hours is displayed
        ' as 01:00:00.
        timeElapsed = timeElapsed.Add(New TimeSpan(0, 0, 1))
        lblTime.Text = String.Format("{0}:{1}:{2}", VB.Format(timeElapsed.Hours, "00"), VB.Format(timeElapsed.Minutes, "00"), VB.Format(timeElapsed.Seconds, "00"))
    End Sub

    ''' <summary>
    ''' Stop keeps timeElapsed so that Maximize can show it as the last session time. The next Start
    ''' then resets it.
    ''' </summary>
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        Paused = False
        Stopped = True
        ChangeUsageState(0)
        _Timer.Stop()
        Maximize()

    End Sub

    ''' <summary>
    ''' Pause keeps timeElapsed, so Start continues the count. Clearing Stopped hides the
    ''' last-session text.
    ''' </summary>
    Private Sub btnPause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPause.Click
        _Timer.Stop()
        Paused = True
        Stopped = False
        ChangeUsageState(1)
        Maximize()

    End Sub
End Class
