<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class glowna
    Private components As System.ComponentModel.IContainer
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents UruchomToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.UruchomToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("Uruchom")
        Me.ZamknijToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("Zamknij")
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.podatek = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.podatek0 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.kod13 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cena = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.nazwa1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.TextBox0 = New System.Windows.Forms.TextBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.TextBox4 = New System.Windows.Forms.TextBox()
        Me.TextBox5 = New System.Windows.Forms.TextBox()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.TextBox7 = New System.Windows.Forms.TextBox()
        Me.TextBox8 = New System.Windows.Forms.TextBox()
        Me.TextBox9 = New System.Windows.Forms.TextBox()
        Me.TextBox11 = New System.Windows.Forms.TextBox()
        Me.TextBox19 = New System.Windows.Forms.TextBox()
        Me.ComboBox1 = New System.Windows.Forms.ComboBox()
        Me.ComboBox2 = New System.Windows.Forms.ComboBox()
        Me.SuspendLayout()
        '
        'Timer1, ContextMenuStrip1, ToolStrip1
        '
        Me.Timer1.Interval = 1000
        Me.Timer1.Enabled = True
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.UruchomToolStripMenuItem, Me.ZamknijToolStripMenuItem})
        Me.UruchomToolStripMenuItem.Name = "UruchomToolStripMenuItem"
        Me.ZamknijToolStripMenuItem.Name = "ZamknijToolStripMenuItem"
        Me.ToolStrip1.Items.Add(Me.ToolStripLabel1)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        '
        'DataGridView1: the seven ColumnN first, by position; the other five are read by name
        '
        Dim kolumny() As System.Windows.Forms.DataGridViewTextBoxColumn = {Me.Column1, Me.Column2, Me.Column3, Me.Column7, Me.Column4, Me.Column5, Me.Column6, Me.podatek, Me.podatek0, Me.kod13, Me.cena, Me.nazwa1}
        Dim nazwy() As String = {"Column1", "Column2", "Column3", "Column7", "Column4", "Column5", "Column6", "podatek", "podatek0", "kod13", "cena", "nazwa1"}
        For k As Integer = 0 To kolumny.Length - 1
            kolumny(k).Name = nazwy(k)
            kolumny(k).HeaderText = nazwy(k)
        Next
        Me.DataGridView1.Columns.AddRange(kolumny)
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.Location = New System.Drawing.Point(12, 250)
        Me.DataGridView1.Size = New System.Drawing.Size(400, 100)
        Me.DataGridView1.Name = "DataGridView1"
        '
        'Labels: the clock, the captions and the values beside them, of fixed size (the polling loop sets them from its own thread)
        '
        Dim etykiety() As System.Windows.Forms.Label = {Me.Label1, Me.Label2, Me.Label5, Me.Label4, Me.Label6, Me.Label7, Me.Label8, Me.Label9, Me.Label10, Me.Label11}
        Dim nazwy_etykiet() As String = {"Label1", "Label2", "Label5", "Label4", "Label6", "Label7", "Label8", "Label9", "Label10", "Label11"}
        Dim miejsca() As Integer = {12, 40, 280, 40, 12, 70, 100, 70, 12, 100, 100, 100, 280, 100, 12, 130, 100, 130, 12, 160}
        For k As Integer = 0 To etykiety.Length - 1
            etykiety(k).Name = nazwy_etykiet(k)
            etykiety(k).Location = New System.Drawing.Point(miejsca(2 * k), miejsca(2 * k + 1))
            etykiety(k).Size = New System.Drawing.Size(If(miejsca(2 * k) = 12, 85, 140), 20)
        Next
        Me.Label5.Text = "Katalog:"
        Me.Label6.Text = "Drukarka:"
        Me.Label9.Text = "Stan:"
        Me.Label11.Size = New System.Drawing.Size(400, 40)
        '
        'Buttons
        '
        Dim przyciski() As System.Windows.Forms.Button = {Me.Button1, Me.Button2, Me.Button3, Me.Button4}
        Dim napisy() As String = {"Start", "Stop", "Status", "Anuluj"}
        For k As Integer = 0 To 3
            przyciski(k).Name = "Button" & (k + 1)
            przyciski(k).Text = napisy(k)
            przyciski(k).Location = New System.Drawing.Point(12 + 100 * k, 205)
            przyciski(k).Size = New System.Drawing.Size(90, 28)
        Next
        '
        'The fields of the receipt held on the form (hidden in glowna_Shown)
        '
        Dim pola() As System.Windows.Forms.Control = {Me.TextBox0, Me.TextBox1, Me.TextBox2, Me.TextBox4, Me.TextBox5, Me.TextBox6, Me.TextBox7, Me.TextBox8, Me.TextBox9, Me.TextBox11, Me.TextBox19, Me.ComboBox1, Me.ComboBox2}
        Dim nazwy_pol() As String = {"TextBox0", "TextBox1", "TextBox2", "TextBox4", "TextBox5", "TextBox6", "TextBox7", "TextBox8", "TextBox9", "TextBox11", "TextBox19", "ComboBox1", "ComboBox2"}
        For k As Integer = 0 To pola.Length - 1
            pola(k).Name = nazwy_pol(k)
            pola(k).Location = New System.Drawing.Point(12 + 31 * k, 360)
            pola(k).Size = New System.Drawing.Size(30, 20)
        Next
        Me.Panel1.Name = "Panel1"
        Me.Panel2.Name = "Panel2"
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox2.Name = "PictureBox2"
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.Panel1.Size = New System.Drawing.Size(0, 0)
        Me.Panel2.Size = New System.Drawing.Size(0, 0)
        Me.PictureBox1.Size = New System.Drawing.Size(0, 0)
        Me.PictureBox2.Size = New System.Drawing.Size(0, 0)
        Me.LinkLabel1.Size = New System.Drawing.Size(0, 0)
        '
        'glowna
        '
        Me.ClientSize = New System.Drawing.Size(424, 245)
        Me.ContextMenuStrip = Me.ContextMenuStrip1
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.DataGridView1, Me.Panel1, Me.Panel2, Me.PictureBox1, Me.PictureBox2, Me.LinkLabel1})
        Me.Controls.AddRange(etykiety)
        Me.Controls.AddRange(przyciski)
        Me.Controls.AddRange(pola)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Name = "glowna"
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
End Class
