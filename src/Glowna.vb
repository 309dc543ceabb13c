' Main window of a print module: it loads settings from config.ini and param.ini next to the
' executable, connects to MySQL with them, and gives buttons that start or stop a background job
' and send printer commands. glowna_Load must run before polacz_z_baza, because it creates the Ini
' readers, the connection and command objects, and the key used to decode the stored password.
' Button1 and Button2 talk to the background work only through the shared zastopuj_petle flag,
' which Button1 clears before starting the worker and Button2 sets.
Imports System.IO.Ports

Imports MySql.Data.MySqlClient

Partial Public Class glowna
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents ZamknijToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents TextBox19 As System.Windows.Forms.TextBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents TextBox0 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox11 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox9 As System.Windows.Forms.TextBox
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column7 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents podatek As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents podatek0 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents kod13 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cena As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents nazwa1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox

    ''' <summary>
    ''' Shared scratch text for the statement being sent, overwritten by each query step in
    ''' polacz_z_baza.
    ''' </summary>
    Public sql As String
    Public login As String

    Public conn As MySqlConnection
    Public myCommand As MySqlCommand
    Public haslo As String
    Public user2 As String
    Public pass2 As String
    Public serwer As String
    Public port2 As String
    Public baza As String
    Public openbase As String
    Dim port As SerialPort
    ''' <summary>
    ''' Reader for config.ini, created in glowna_Load and read by polacz_z_baza for the server,
    ''' port, database, login and encoded password.
    ''' </summary>
    Public config As Ini
    Public rok As String
    Public miesiac As String
    ''' <summary>
    ''' Key passed with the stored password to XORDecryption; it is set in glowna_Load, so the
    ''' password cannot be decoded before the form has loaded.
    ''' </summary>
    Public klucz_szyfrujacy As String

    Function polacz_z_baza()
        user2 = config.Read("Config", "login", "")
        ' The password is kept encoded in config.ini and decoded here with klucz_szyfrujacy; an
        ' absent entry reads as the default given here.
        pass2 = XORDecryption(klucz_szyfrujacy, config.Read("Config", "haslo", ""))
        serwer = config.Read("Config", "serwer", "")
        port2 = config.Read("Config", "port", "")
        baza = config.Read("Config", "baza", "")
        ' Adds UTF-8 charset, zero datetimes read without error, user variables allowed in SQL and
        ' a 600 second command timeout to the values read above.
        openbase = "server=" & serwer & ";user id=" & user2 & ";port=" & port2 & ";password=" & pass2 & ";database=" & baza & ";CHARSET=utf8;Allow Zero Datetime=True;allow user variables=True ;default command timeout=600;"
        Me.Text = "Etiuda - moduł wydruków"

        Try
            conn.ConnectionString = openbase

            ' Only a MySqlException is caught here, so other failures from Open propagate to the
            ' caller.
            conn.Open()
        Catch myerror As MySqlException

            ' On a failed connection, the modal error dialog is shown unless the login read from
            ' config.ini equals this one fixed value, in which case the failure passes silently.
            If Not user2 = "A3dj6bf0HM2Xd4aFQ" Then
                _okno_.Label1.Text = "Nie można połączyć z bazą danych. "
                _okno_.ShowDialog()

            End If

        End Try
        ' When Open failed, the state stays Closed and both setup statements are skipped.
        If conn.State <> ConnectionState.Closed Then
            myCommand.Connection = conn
            sql = "set collation_connection=utf8_polish_ci ;"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()
            ' Doubling every backtick lets any database name sit inside the quoted identifier; a
            ' name db`x becomes `db``x`.
            sql = "ALTER DATABASE `" & Replace(baza, "`", "``") & "` CHARACTER SET utf8 COLLATE utf8_polish_ci ;"
            myCommand.CommandText = sql
            myCommand.ExecuteNonQuery()
        End If


    End Function
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
    End Sub


    Private Sub NotifyIcon1_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    End Sub

    Private Sub UruchomToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UruchomToolStripMenuItem.Click
        ' The menu entry takes exactly the same path as Button1, including its busy check.
        Button1.PerformClick()
    End Sub


    Private Sub ZamknijToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZamknijToolStripMenuItem.Click
        Close()
    End Sub



    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' The flag is cleared before starting so a stop request left over from an earlier run does
        ' not end the new one at once.
        zastopuj_petle = False
        ' A second click while the worker runs starts nothing new; it only clears the stop flag
        ' again.
        If Not BackgroundWorker1.IsBusy Then BackgroundWorker1.RunWorkerAsync()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Only sets the shared flag; the running work must check it, so stopping is not immediate.
        zastopuj_petle = True
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Label11.Visible = True
        ' The result of DF_ENQ is shown as label text, and the label is revealed first.
        Label11.Text = DF_ENQ()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Anuluj_Par()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Label1.Text = Date.Now.ToLongTimeString

        ' Day and month with leading zeros, then the four-digit year, separated by dots.
        Label2.Text = Format(Now, "dd.MM.yyyy")


    End Sub

    Private Sub glowna_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Turns off the WinForms check on control access from other threads, so code outside the
        ' UI thread can touch the form's controls without an exception.
        CheckForIllegalCrossThreadCalls = False
        config = New Ini(IO.Path.Combine(Application.StartupPath, "config.ini"))
        ' param.ini is read from the startup folder too; a missing entry returns the default given
        ' in the Read call.
        param = New Ini(IO.Path.Combine(Application.StartupPath, "param.ini"))
        conn = New MySqlConnection
        myCommand = New MySqlCommand
        klucz_szyfrujacy = "Etiuda-wydruki"
        opis = ""
        ' Read once at load; later changes to param.ini are not seen until the form loads again.
        JakWysylacDoDrukarki = param.Read("Strona2", "JakWysylacDoDrukarki", "")

    End Sub

End Class
