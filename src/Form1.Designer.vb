<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle19 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle22 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle23 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle24 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle20 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle21 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.ButtonStop = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.ButtonStart = New System.Windows.Forms.Button()
        Me.PictureBoxSearching = New System.Windows.Forms.PictureBox()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.PictureBoxLogo = New System.Windows.Forms.PictureBox()
        Me.TimerFrmClose = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonCSV = New System.Windows.Forms.Button()
        Me.ButtonStartDhcp = New System.Windows.Forms.Button()
        Me.ButtonStartOnvif = New System.Windows.Forms.Button()
        Me.Number = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.IP = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Port = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CamTitle = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.CamName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Manufacturer = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MAC = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.PictureBoxSearching, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonStop
        '
        Me.ButtonStop.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ButtonStop.Location = New System.Drawing.Point(414, 10)
        Me.ButtonStop.Name = "ButtonStop"
        Me.ButtonStop.Size = New System.Drawing.Size(88, 34)
        Me.ButtonStop.TabIndex = 4
        Me.ButtonStop.Text = "中止"
        Me.ButtonStop.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.TextBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox1.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(13, 344)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TextBox1.Size = New System.Drawing.Size(464, 60)
        Me.TextBox1.TabIndex = 6
        Me.TextBox1.TabStop = False
        '
        'ButtonStart
        '
        Me.ButtonStart.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ButtonStart.Location = New System.Drawing.Point(62, 10)
        Me.ButtonStart.Name = "ButtonStart"
        Me.ButtonStart.Size = New System.Drawing.Size(135, 34)
        Me.ButtonStart.TabIndex = 1
        Me.ButtonStart.Text = "検出(UPnP/UDP)"
        Me.ButtonStart.UseVisualStyleBackColor = True
        '
        'PictureBoxSearching
        '
        Me.PictureBoxSearching.BackgroundImage = CType(resources.GetObject("PictureBoxSearching.BackgroundImage"), System.Drawing.Image)
        Me.PictureBoxSearching.Image = CType(resources.GetObject("PictureBoxSearching.Image"), System.Drawing.Image)
        Me.PictureBoxSearching.Location = New System.Drawing.Point(16, 10)
        Me.PictureBoxSearching.Name = "PictureBoxSearching"
        Me.PictureBoxSearching.Size = New System.Drawing.Size(32, 33)
        Me.PictureBoxSearching.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBoxSearching.TabIndex = 3
        Me.PictureBoxSearching.TabStop = False
        Me.PictureBoxSearching.Visible = False
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToResizeRows = False
        DataGridViewCellStyle18.BackColor = System.Drawing.Color.FromArgb(CType(CType(208, Byte), Integer), CType(CType(208, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.DataGridView1.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle18
        Me.DataGridView1.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.DataGridView1.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle19.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle19.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle19.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle19.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle19.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle19.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle19.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle19
        Me.DataGridView1.ColumnHeadersHeight = 25
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Number, Me.IP, Me.Port, Me.CamTitle, Me.CamName, Me.Manufacturer, Me.MAC})
        DataGridViewCellStyle22.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle22.BackColor = System.Drawing.Color.LightSteelBlue
        DataGridViewCellStyle22.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle22.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle22.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle22.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle22.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.DefaultCellStyle = DataGridViewCellStyle22
        Me.DataGridView1.EnableHeadersVisualStyles = False
        Me.DataGridView1.GridColor = System.Drawing.Color.DarkBlue
        Me.DataGridView1.Location = New System.Drawing.Point(12, 53)
        Me.DataGridView1.MultiSelect = False
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle23.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle23.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle23.Font = New System.Drawing.Font("MS UI Gothic", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        DataGridViewCellStyle23.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle23.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle23.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle23.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.DataGridView1.RowHeadersDefaultCellStyle = DataGridViewCellStyle23
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.RowHeadersWidth = 21
        Me.DataGridView1.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle24.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        DataGridViewCellStyle24.SelectionBackColor = System.Drawing.Color.Navy
        Me.DataGridView1.RowsDefaultCellStyle = DataGridViewCellStyle24
        Me.DataGridView1.RowTemplate.Height = 21
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.Size = New System.Drawing.Size(760, 285)
        Me.DataGridView1.TabIndex = 5
        '
        'PictureBoxLogo
        '
        Me.PictureBoxLogo.Image = CType(resources.GetObject("PictureBoxLogo.Image"), System.Drawing.Image)
        Me.PictureBoxLogo.Location = New System.Drawing.Point(500, 348)
        Me.PictureBoxLogo.Name = "PictureBoxLogo"
        Me.PictureBoxLogo.Size = New System.Drawing.Size(272, 49)
        Me.PictureBoxLogo.TabIndex = 5
        Me.PictureBoxLogo.TabStop = False
        '
        'TimerFrmClose
        '
        Me.TimerFrmClose.Interval = 500
        '
        'ButtonCSV
        '
        Me.ButtonCSV.Font = New System.Drawing.Font("MS UI Gothic", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ButtonCSV.Location = New System.Drawing.Point(609, 10)
        Me.ButtonCSV.Name = "ButtonCSV"
        Me.ButtonCSV.Size = New System.Drawing.Size(88, 34)
        Me.ButtonCSV.TabIndex = 5
        Me.ButtonCSV.Text = "CSV保存"
        Me.ButtonCSV.UseVisualStyleBackColor = True
        '
        'ButtonStartDhcp
        '
        Me.ButtonStartDhcp.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ButtonStartDhcp.Location = New System.Drawing.Point(203, 10)
        Me.ButtonStartDhcp.Name = "ButtonStartDhcp"
        Me.ButtonStartDhcp.Size = New System.Drawing.Size(83, 34)
        Me.ButtonStartDhcp.TabIndex = 2
        Me.ButtonStartDhcp.Text = "検出(DHCP)"
        Me.ButtonStartDhcp.UseVisualStyleBackColor = True
        '
        'ButtonStartOnvif
        '
        Me.ButtonStartOnvif.Font = New System.Drawing.Font("MS UI Gothic", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.ButtonStartOnvif.Location = New System.Drawing.Point(292, 10)
        Me.ButtonStartOnvif.Name = "ButtonStartOnvif"
        Me.ButtonStartOnvif.Size = New System.Drawing.Size(85, 34)
        Me.ButtonStartOnvif.TabIndex = 3
        Me.ButtonStartOnvif.Text = "検出（Onvif）"
        Me.ButtonStartOnvif.UseVisualStyleBackColor = True
        '
        'Number
        '
        DataGridViewCellStyle20.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.Number.DefaultCellStyle = DataGridViewCellStyle20
        Me.Number.FillWeight = 50.0!
        Me.Number.HeaderText = "No."
        Me.Number.Name = "Number"
        Me.Number.ReadOnly = True
        Me.Number.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Number.Width = 50
        '
        'IP
        '
        Me.IP.FillWeight = 120.0!
        Me.IP.HeaderText = "IPアドレス"
        Me.IP.Name = "IP"
        Me.IP.ReadOnly = True
        Me.IP.Width = 120
        '
        'Port
        '
        Me.Port.FillWeight = 60.0!
        Me.Port.HeaderText = "Port"
        Me.Port.Name = "Port"
        Me.Port.ReadOnly = True
        Me.Port.Width = 60
        '
        'CamTitle
        '
        Me.CamTitle.FillWeight = 150.0!
        Me.CamTitle.HeaderText = "カメラタイトル"
        Me.CamTitle.Name = "CamTitle"
        Me.CamTitle.ReadOnly = True
        Me.CamTitle.Width = 150
        '
        'CamName
        '
        Me.CamName.FillWeight = 120.0!
        Me.CamName.HeaderText = "カメラ品番"
        Me.CamName.Name = "CamName"
        Me.CamName.ReadOnly = True
        Me.CamName.Width = 120
        '
        'Manufacturer
        '
        Me.Manufacturer.HeaderText = "メーカー"
        Me.Manufacturer.Name = "Manufacturer"
        Me.Manufacturer.ReadOnly = True
        '
        'MAC
        '
        DataGridViewCellStyle21.Font = New System.Drawing.Font("ＭＳ ゴシック", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(128, Byte))
        Me.MAC.DefaultCellStyle = DataGridViewCellStyle21
        Me.MAC.FillWeight = 120.0!
        Me.MAC.HeaderText = "MAC"
        Me.MAC.Name = "MAC"
        Me.MAC.ReadOnly = True
        Me.MAC.Width = 120
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(784, 410)
        Me.Controls.Add(Me.ButtonStartOnvif)
        Me.Controls.Add(Me.ButtonStartDhcp)
        Me.Controls.Add(Me.ButtonCSV)
        Me.Controls.Add(Me.PictureBoxLogo)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.PictureBoxSearching)
        Me.Controls.Add(Me.ButtonStart)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.ButtonStop)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(800, 448)
        Me.Name = "Form1"
        Me.Text = "NetCam Finder V2"
        CType(Me.PictureBoxSearching, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBoxLogo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonStop As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents ButtonStart As System.Windows.Forms.Button
    Friend WithEvents PictureBoxSearching As System.Windows.Forms.PictureBox
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents PictureBoxLogo As System.Windows.Forms.PictureBox
    Friend WithEvents TimerFrmClose As System.Windows.Forms.Timer
    Friend WithEvents ButtonCSV As System.Windows.Forms.Button
    Friend WithEvents ButtonStartDhcp As System.Windows.Forms.Button
    Friend WithEvents ButtonStartOnvif As System.Windows.Forms.Button
    Friend WithEvents Number As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents IP As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Port As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CamTitle As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents CamName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Manufacturer As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents MAC As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
