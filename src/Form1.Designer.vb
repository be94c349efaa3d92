<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Form1
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Me.SerialPort1 = New MonoSerialPort()
        Me.DGV = New DataGridView()
        Me.Column1 = New DataGridViewTextBoxColumn()
        Me.Column2 = New DataGridViewTextBoxColumn()
        Me.Column3 = New DataGridViewTextBoxColumn()
        Me.Column4 = New DataGridViewTextBoxColumn()
        Me.Column5 = New DataGridViewTextBoxColumn()
        Me.Column6 = New DataGridViewComboBoxColumn()
        Me.Column7 = New DataGridViewComboBoxColumn()
        Me.Column8 = New DataGridViewComboBoxColumn()
        Me.Column9 = New DataGridViewComboBoxColumn()
        Me.Column10 = New DataGridViewComboBoxColumn()
        Me.Column11 = New DataGridViewComboBoxColumn()
        Me.Column12 = New DataGridViewComboBoxColumn()
        Me.PortButton = New Button()
        Me.ReadButton = New Button()
        Me.WriteButton = New Button()
        Me.COMStatus = New Label()
        Me.ComboBox1 = New ComboBox()
        Me.CheckBox1 = New CheckBox()
        Me.CheckBox2 = New CheckBox()
        Me.CheckBox4 = New CheckBox()
        Me.ComboBox2 = New ComboBox()
        Me.ComboBox3 = New ComboBox()
        Me.ComboBox4 = New ComboBox()
        Me.ComboBox5 = New ComboBox()
        Me.ComboBox7 = New ComboBox()
        Me.ComboBox8 = New ComboBox()
        Me.ComboBox10 = New ComboBox()
        Me.TextBox1 = New TextBox()
        Me.TextBox2 = New TextBox()
        '
        'DGV
        '
        Me.DGV.AllowUserToAddRows = False
        Me.DGV.Columns.AddRange(New DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3, Me.Column4, Me.Column5, Me.Column6, Me.Column7, Me.Column8, Me.Column9, Me.Column10, Me.Column11, Me.Column12})
        Me.DGV.Location = New Point(10, 45)
        Me.DGV.RowHeadersVisible = False
        Me.DGV.Size = New Size(940, 400)
        Me.Column1.HeaderText = "No."
        Me.Column1.ReadOnly = True
        Me.Column1.Width = 40
        Me.Column2.HeaderText = "RX Frequency"
        Me.Column3.HeaderText = "RX Tone"
        Me.Column4.HeaderText = "TX Frequency"
        Me.Column5.HeaderText = "TX Tone"
        For Each c As DataGridViewColumn In New DataGridViewColumn() {Me.Column2, Me.Column3, Me.Column4, Me.Column5}
            c.Width = 95
        Next
        Dim n As Integer = 0
        For Each c As DataGridViewComboBoxColumn In New DataGridViewComboBoxColumn() {Me.Column6, Me.Column7, Me.Column8, Me.Column9, Me.Column10, Me.Column11, Me.Column12}
            n += 1
            c.HeaderText = "Option " & n
            c.Items.AddRange("0", "1")
            c.Width = 68
        Next
        '
        'Commands, port and band
        '
        Me.PortButton.Location = New Point(10, 10)
        Me.PortButton.Text = "Port..."
        Me.ReadButton.Location = New Point(95, 10)
        Me.ReadButton.Text = "Read"
        Me.WriteButton.Location = New Point(180, 10)
        Me.WriteButton.Text = "Write"
        Me.COMStatus.Location = New Point(270, 15)
        Me.COMStatus.AutoSize = True
        Me.COMStatus.Text = "COM1"
        Me.ComboBox1.DropDownStyle = ComboBoxStyle.DropDownList
        Me.ComboBox1.Items.AddRange(New Object() {"136-174 MHz", "400-480 MHz"})
        Me.ComboBox1.Location = New Point(420, 11)
        '
        'Settings and password
        '
        Me.CheckBox1.Text = "Setting 1"
        Me.CheckBox2.Text = "Setting 2"
        Me.CheckBox4.Text = "Setting 3"
        Dim x As Integer = 10
        For Each c As Control In New Control() {Me.CheckBox1, Me.CheckBox2, Me.CheckBox4}
            c.Location = New Point(x, 475)
            x += 110
        Next
        Dim items() As Integer = {10, 10, 10, 10, 2, 4, 2}
        n = 0
        x = 10
        For Each c As ComboBox In New ComboBox() {Me.ComboBox2, Me.ComboBox3, Me.ComboBox4, Me.ComboBox5, Me.ComboBox7, Me.ComboBox8, Me.ComboBox10}
            c.DropDownStyle = ComboBoxStyle.DropDownList
            For i As Integer = 0 To items(n) - 1
                c.Items.Add(CStr(i))
            Next
            c.SelectedIndex = 0
            c.Location = New Point(x, 530)
            c.Width = 100
            Me.Controls.Add(New Label() With {.Text = "Setting " & (n + 4), .Location = New Point(x, 510), .AutoSize = True})
            n += 1
            x += 110
        Next
        Me.Controls.Add(New Label() With {.Text = "Password", .Location = New Point(10, 580), .AutoSize = True})
        Me.TextBox1.Location = New Point(120, 577)
        Me.Controls.Add(New Label() With {.Text = "New password", .Location = New Point(240, 580), .AutoSize = True})
        Me.TextBox2.Location = New Point(350, 577)
        '
        'Form1
        '
        Me.ClientSize = New Size(960, 620)
        Me.Controls.AddRange(New Control() {Me.DGV, Me.PortButton, Me.ReadButton, Me.WriteButton, Me.COMStatus, Me.ComboBox1, Me.CheckBox1, Me.CheckBox2, Me.CheckBox4, Me.ComboBox2, Me.ComboBox3, Me.ComboBox4, Me.ComboBox5, Me.ComboBox7, Me.ComboBox8, Me.ComboBox10, Me.TextBox1, Me.TextBox2})
        Me.Text = "Analog1"
    End Sub

    Friend WithEvents SerialPort1 As MonoSerialPort
    Friend WithEvents DGV As DataGridView
    Friend WithEvents Column1 As DataGridViewTextBoxColumn
    Friend WithEvents Column2 As DataGridViewTextBoxColumn
    Friend WithEvents Column3 As DataGridViewTextBoxColumn
    Friend WithEvents Column4 As DataGridViewTextBoxColumn
    Friend WithEvents Column5 As DataGridViewTextBoxColumn
    Friend WithEvents Column6 As DataGridViewComboBoxColumn
    Friend WithEvents Column7 As DataGridViewComboBoxColumn
    Friend WithEvents Column8 As DataGridViewComboBoxColumn
    Friend WithEvents Column9 As DataGridViewComboBoxColumn
    Friend WithEvents Column10 As DataGridViewComboBoxColumn
    Friend WithEvents Column11 As DataGridViewComboBoxColumn
    Friend WithEvents Column12 As DataGridViewComboBoxColumn
    Friend WithEvents PortButton As Button
    Friend WithEvents ReadButton As Button
    Friend WithEvents WriteButton As Button
    Friend WithEvents COMStatus As Label
    Friend WithEvents ComboBox1 As ComboBox
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents CheckBox2 As CheckBox
    Friend WithEvents CheckBox4 As CheckBox
    Friend WithEvents ComboBox2 As ComboBox
    Friend WithEvents ComboBox3 As ComboBox
    Friend WithEvents ComboBox4 As ComboBox
    Friend WithEvents ComboBox5 As ComboBox
    Friend WithEvents ComboBox7 As ComboBox
    Friend WithEvents ComboBox8 As ComboBox
    Friend WithEvents ComboBox10 As ComboBox
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents TextBox2 As TextBox
End Class
