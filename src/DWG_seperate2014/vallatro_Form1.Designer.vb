Namespace DWG_seperate2014
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class vallatro_Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.Add_DWG = New System.Windows.Forms.Button()
        Me.Add_dir = New System.Windows.Forms.Button()
        Me.ClearList = New System.Windows.Forms.Button()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.AssignDir = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.path_save = New System.Windows.Forms.TextBox()
        Me.Start = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.LayerBlockSet = New System.Windows.Forms.Button()
        Me.rb_DWG = New System.Windows.Forms.RadioButton()
        Me.rb_PNG = New System.Windows.Forms.RadioButton()
        Me.rb_Real = New System.Windows.Forms.RadioButton()
        Me.rb_JPG = New System.Windows.Forms.RadioButton()
        Me.rb_DWF = New System.Windows.Forms.RadioButton()
        Me.rb_PDF = New System.Windows.Forms.RadioButton()
        Me.Cbb_PlotStyle = New System.Windows.Forms.ComboBox()
        Me.Cbb_Size = New System.Windows.Forms.ComboBox()
        Me.Cbb_plottor = New System.Windows.Forms.ComboBox()
        Me.Cbb_Seperate = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ThisDWG = New System.Windows.Forms.CheckBox()
        Me.Label_Logo = New System.Windows.Forms.Label()
        Me.BtStop = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.rb_both = New System.Windows.Forms.RadioButton()
        Me.RB_PS = New System.Windows.Forms.RadioButton()
        Me.RB_ms = New System.Windows.Forms.RadioButton()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.RB_W = New System.Windows.Forms.RadioButton()
        Me.RB_Z = New System.Windows.Forms.RadioButton()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'Add_DWG
        '
        Me.Add_DWG.Location = New System.Drawing.Point(20, 376)
        Me.Add_DWG.Name = "Add_DWG"
        Me.Add_DWG.Size = New System.Drawing.Size(139, 21)
        Me.Add_DWG.TabIndex = 1
        Me.Add_DWG.Text = "选择DWG文件"
        Me.Add_DWG.UseVisualStyleBackColor = True
        '
        'Add_dir
        '
        Me.Add_dir.Location = New System.Drawing.Point(155, 376)
        Me.Add_dir.Name = "Add_dir"
        Me.Add_dir.Size = New System.Drawing.Size(53, 21)
        Me.Add_dir.TabIndex = 2
        Me.Add_dir.Text = "夹"
        Me.Add_dir.UseVisualStyleBackColor = True
        '
        'ClearList
        '
        Me.ClearList.Location = New System.Drawing.Point(205, 376)
        Me.ClearList.Name = "ClearList"
        Me.ClearList.Size = New System.Drawing.Size(34, 20)
        Me.ClearList.TabIndex = 3
        Me.ClearList.Text = "C"
        Me.ClearList.UseVisualStyleBackColor = True
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Location = New System.Drawing.Point(-4, -2)
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.ScrollBarsEnabled = False
        Me.WebBrowser1.Size = New System.Drawing.Size(716, 46)
        Me.WebBrowser1.TabIndex = 4
        Me.WebBrowser1.TabStop = False
        Me.WebBrowser1.Url = New System.Uri("http://www.vendor.example/chn/bar.html", System.UriKind.Absolute)
        Me.WebBrowser1.WebBrowserShortcutsEnabled = False
        '
        'AssignDir
        '
        Me.AssignDir.Location = New System.Drawing.Point(20, 402)
        Me.AssignDir.Name = "AssignDir"
        Me.AssignDir.Size = New System.Drawing.Size(219, 22)
        Me.AssignDir.TabIndex = 5
        Me.AssignDir.Text = "指定保存文件夹"
        Me.AssignDir.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3})
        Me.DataGridView1.Location = New System.Drawing.Point(257, 57)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.RowTemplate.Height = 23
        Me.DataGridView1.Size = New System.Drawing.Size(435, 339)
        Me.DataGridView1.TabIndex = 6
        Me.DataGridView1.TabStop = False
        '
        'Column1
        '
        Me.Column1.HeaderText = "序号"
        Me.Column1.MinimumWidth = 25
        Me.Column1.Name = "Column1"
        Me.Column1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column1.Width = 25
        '
        'Column2
        '
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        Me.Column2.DefaultCellStyle = DataGridViewCellStyle1
        Me.Column2.HeaderText = "文件名"
        Me.Column2.MinimumWidth = 100
        Me.Column2.Name = "Column2"
        Me.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column2.Width = 360
        '
        'Column3
        '
        Me.Column3.HeaderText = "状态"
        Me.Column3.MinimumWidth = 25
        Me.Column3.Name = "Column3"
        Me.Column3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column3.Width = 45
        '
        'path_save
        '
        Me.path_save.Location = New System.Drawing.Point(257, 404)
        Me.path_save.Name = "path_save"
        Me.path_save.ReadOnly = True
        Me.path_save.Size = New System.Drawing.Size(435, 21)
        Me.path_save.TabIndex = 7
        Me.path_save.TabStop = False
        '
        'Start
        '
        Me.Start.Location = New System.Drawing.Point(20, 431)
        Me.Start.Name = "Start"
        Me.Start.Size = New System.Drawing.Size(139, 64)
        Me.Start.TabIndex = 8
        Me.Start.Text = "开始"
        Me.Start.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.LayerBlockSet)
        Me.GroupBox1.Controls.Add(Me.rb_DWG)
        Me.GroupBox1.Controls.Add(Me.rb_PNG)
        Me.GroupBox1.Controls.Add(Me.rb_Real)
        Me.GroupBox1.Controls.Add(Me.rb_JPG)
        Me.GroupBox1.Controls.Add(Me.rb_DWF)
        Me.GroupBox1.Controls.Add(Me.rb_PDF)
        Me.GroupBox1.Controls.Add(Me.Cbb_PlotStyle)
        Me.GroupBox1.Controls.Add(Me.Cbb_Size)
        Me.GroupBox1.Controls.Add(Me.Cbb_plottor)
        Me.GroupBox1.Controls.Add(Me.Cbb_Seperate)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 48)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(226, 204)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        '
        'LayerBlockSet
        '
        Me.LayerBlockSet.Location = New System.Drawing.Point(150, 96)
        Me.LayerBlockSet.Name = "LayerBlockSet"
        Me.LayerBlockSet.Size = New System.Drawing.Size(71, 20)
        Me.LayerBlockSet.TabIndex = 16
        Me.LayerBlockSet.Text = "设定图层"
        Me.LayerBlockSet.UseVisualStyleBackColor = True
        Me.LayerBlockSet.Visible = False
        '
        'rb_DWG
        '
        Me.rb_DWG.AutoSize = True
        Me.rb_DWG.Location = New System.Drawing.Point(101, 63)
        Me.rb_DWG.Name = "rb_DWG"
        Me.rb_DWG.Size = New System.Drawing.Size(65, 16)
        Me.rb_DWG.TabIndex = 15
        Me.rb_DWG.TabStop = True
        Me.rb_DWG.Text = "DWG分图"
        Me.rb_DWG.UseVisualStyleBackColor = True
        '
        'rb_PNG
        '
        Me.rb_PNG.AutoSize = True
        Me.rb_PNG.Location = New System.Drawing.Point(101, 41)
        Me.rb_PNG.Name = "rb_PNG"
        Me.rb_PNG.Size = New System.Drawing.Size(41, 16)
        Me.rb_PNG.TabIndex = 14
        Me.rb_PNG.Text = "PNG"
        Me.rb_PNG.UseVisualStyleBackColor = True
        Me.rb_PNG.Visible = False
        '
        'rb_Real
        '
        Me.rb_Real.AutoSize = True
        Me.rb_Real.Location = New System.Drawing.Point(101, 19)
        Me.rb_Real.Name = "rb_Real"
        Me.rb_Real.Size = New System.Drawing.Size(83, 16)
        Me.rb_Real.TabIndex = 13
        Me.rb_Real.Text = "真实打印机"
        Me.rb_Real.UseVisualStyleBackColor = True
        Me.rb_Real.Visible = False
        '
        'rb_JPG
        '
        Me.rb_JPG.AutoSize = True
        Me.rb_JPG.Location = New System.Drawing.Point(23, 63)
        Me.rb_JPG.Name = "rb_JPG"
        Me.rb_JPG.Size = New System.Drawing.Size(41, 16)
        Me.rb_JPG.TabIndex = 12
        Me.rb_JPG.Text = "JPG"
        Me.rb_JPG.UseVisualStyleBackColor = True
        '
        'rb_DWF
        '
        Me.rb_DWF.AutoSize = True
        Me.rb_DWF.Location = New System.Drawing.Point(23, 41)
        Me.rb_DWF.Name = "rb_DWF"
        Me.rb_DWF.Size = New System.Drawing.Size(41, 16)
        Me.rb_DWF.TabIndex = 11
        Me.rb_DWF.Text = "DWF"
        Me.rb_DWF.UseVisualStyleBackColor = True
        '
        'rb_PDF
        '
        Me.rb_PDF.AutoSize = True
        Me.rb_PDF.Checked = True
        Me.rb_PDF.Location = New System.Drawing.Point(23, 20)
        Me.rb_PDF.Name = "rb_PDF"
        Me.rb_PDF.Size = New System.Drawing.Size(41, 16)
        Me.rb_PDF.TabIndex = 10
        Me.rb_PDF.TabStop = True
        Me.rb_PDF.Text = "PDF"
        Me.rb_PDF.UseVisualStyleBackColor = True
        '
        'Cbb_PlotStyle
        '
        Me.Cbb_PlotStyle.FormattingEnabled = True
        Me.Cbb_PlotStyle.Location = New System.Drawing.Point(77, 174)
        Me.Cbb_PlotStyle.Name = "Cbb_PlotStyle"
        Me.Cbb_PlotStyle.Size = New System.Drawing.Size(142, 20)
        Me.Cbb_PlotStyle.TabIndex = 7
        '
        'Cbb_Size
        '
        Me.Cbb_Size.FormattingEnabled = True
        Me.Cbb_Size.Location = New System.Drawing.Point(77, 148)
        Me.Cbb_Size.Name = "Cbb_Size"
        Me.Cbb_Size.Size = New System.Drawing.Size(142, 20)
        Me.Cbb_Size.TabIndex = 4
        '
        'Cbb_plottor
        '
        Me.Cbb_plottor.FormattingEnabled = True
        Me.Cbb_plottor.Location = New System.Drawing.Point(77, 122)
        Me.Cbb_plottor.Name = "Cbb_plottor"
        Me.Cbb_plottor.Size = New System.Drawing.Size(142, 20)
        Me.Cbb_plottor.TabIndex = 3
        '
        'Cbb_Seperate
        '
        Me.Cbb_Seperate.FormattingEnabled = True
        Me.Cbb_Seperate.Location = New System.Drawing.Point(77, 96)
        Me.Cbb_Seperate.Name = "Cbb_Seperate"
        Me.Cbb_Seperate.Size = New System.Drawing.Size(142, 20)
        Me.Cbb_Seperate.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 96)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 12)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "分图方法："
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 122)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(65, 12)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "虚拟打印机"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 148)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(65, 12)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "图    幅："
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 174)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(65, 12)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "打印样式："
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 2000
        '
        'ThisDWG
        '
        Me.ThisDWG.AutoSize = True
        Me.ThisDWG.Location = New System.Drawing.Point(167, 479)
        Me.ThisDWG.Name = "ThisDWG"
        Me.ThisDWG.Size = New System.Drawing.Size(72, 16)
        Me.ThisDWG.TabIndex = 11
        Me.ThisDWG.Text = "处理本图"
        Me.ThisDWG.UseVisualStyleBackColor = True
        '
        'Label_Logo
        '
        Me.Label_Logo.AutoSize = True
        Me.Label_Logo.ForeColor = System.Drawing.SystemColors.GradientActiveCaption
        Me.Label_Logo.Location = New System.Drawing.Point(585, 480)
        Me.Label_Logo.Name = "Label_Logo"
        Me.Label_Logo.Size = New System.Drawing.Size(107, 12)
        Me.Label_Logo.TabIndex = 12
        Me.Label_Logo.Text = "WWW.vendor.example"
        '
        'BtStop
        '
        Me.BtStop.Location = New System.Drawing.Point(205, 431)
        Me.BtStop.Name = "BtStop"
        Me.BtStop.Size = New System.Drawing.Size(33, 64)
        Me.BtStop.TabIndex = 13
        Me.BtStop.Text = "停止"
        Me.BtStop.UseVisualStyleBackColor = True
        Me.BtStop.Visible = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.rb_both)
        Me.GroupBox2.Controls.Add(Me.RB_PS)
        Me.GroupBox2.Controls.Add(Me.RB_ms)
        Me.GroupBox2.Location = New System.Drawing.Point(11, 255)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(102, 101)
        Me.GroupBox2.TabIndex = 14
        Me.GroupBox2.TabStop = False
        '
        'rb_both
        '
        Me.rb_both.AutoSize = True
        Me.rb_both.Location = New System.Drawing.Point(14, 68)
        Me.rb_both.Name = "rb_both"
        Me.rb_both.Size = New System.Drawing.Size(47, 16)
        Me.rb_both.TabIndex = 2
        Me.rb_both.TabStop = True
        Me.rb_both.Text = "两者"
        Me.rb_both.UseVisualStyleBackColor = True
        '
        'RB_PS
        '
        Me.RB_PS.AutoSize = True
        Me.RB_PS.Location = New System.Drawing.Point(14, 42)
        Me.RB_PS.Name = "RB_PS"
        Me.RB_PS.Size = New System.Drawing.Size(71, 16)
        Me.RB_PS.TabIndex = 1
        Me.RB_PS.TabStop = True
        Me.RB_PS.Text = "图纸空间"
        Me.RB_PS.UseVisualStyleBackColor = True
        '
        'RB_ms
        '
        Me.RB_ms.AutoSize = True
        Me.RB_ms.Checked = True
        Me.RB_ms.Location = New System.Drawing.Point(13, 18)
        Me.RB_ms.Name = "RB_ms"
        Me.RB_ms.Size = New System.Drawing.Size(71, 16)
        Me.RB_ms.TabIndex = 0
        Me.RB_ms.TabStop = True
        Me.RB_ms.Text = "模型空间"
        Me.RB_ms.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.RB_W)
        Me.GroupBox3.Controls.Add(Me.RB_Z)
        Me.GroupBox3.Location = New System.Drawing.Point(123, 273)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(114, 83)
        Me.GroupBox3.TabIndex = 15
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "排序: "
        '
        'RB_W
        '
        Me.RB_W.AutoSize = True
        Me.RB_W.Location = New System.Drawing.Point(15, 50)
        Me.RB_W.Name = "RB_W"
        Me.RB_W.Size = New System.Drawing.Size(71, 16)
        Me.RB_W.TabIndex = 1
        Me.RB_W.TabStop = True
        Me.RB_W.Text = "W 字排序"
        Me.RB_W.UseVisualStyleBackColor = True
        '
        'RB_Z
        '
        Me.RB_Z.AutoSize = True
        Me.RB_Z.Checked = True
        Me.RB_Z.Location = New System.Drawing.Point(15, 24)
        Me.RB_Z.Name = "RB_Z"
        Me.RB_Z.Size = New System.Drawing.Size(71, 16)
        Me.RB_Z.TabIndex = 0
        Me.RB_Z.TabStop = True
        Me.RB_Z.Text = "Z 字排序"
        Me.RB_Z.UseVisualStyleBackColor = True
        '
        'vallatro_Form1
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(708, 516)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.BtStop)
        Me.Controls.Add(Me.Label_Logo)
        Me.Controls.Add(Me.ThisDWG)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Start)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.path_save)
        Me.Controls.Add(Me.Add_DWG)
        Me.Controls.Add(Me.Add_dir)
        Me.Controls.Add(Me.ClearList)
        Me.Controls.Add(Me.AssignDir)
        Me.Name = "vallatro_Form1"
        Me.Text = "CAD批量打印大师--批量打印,分图,转PDF,DWF,JPG[V0.95]"
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Add_DWG As System.Windows.Forms.Button
    Friend WithEvents Add_dir As System.Windows.Forms.Button
    Friend WithEvents ClearList As System.Windows.Forms.Button
    Friend WithEvents WebBrowser1 As System.Windows.Forms.WebBrowser
    Friend WithEvents AssignDir As System.Windows.Forms.Button
    Friend WithEvents DataGridView1 As System.Windows.Forms.DataGridView
    Friend WithEvents path_save As System.Windows.Forms.TextBox
    Friend WithEvents Start As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Cbb_Size As System.Windows.Forms.ComboBox
    Friend WithEvents Cbb_plottor As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Cbb_Seperate As System.Windows.Forms.ComboBox
    Friend WithEvents Cbb_PlotStyle As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents rb_DWF As System.Windows.Forms.RadioButton
    Friend WithEvents rb_PDF As System.Windows.Forms.RadioButton
    Friend WithEvents rb_PNG As System.Windows.Forms.RadioButton
    Friend WithEvents rb_Real As System.Windows.Forms.RadioButton
    Friend WithEvents rb_JPG As System.Windows.Forms.RadioButton
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ThisDWG As System.Windows.Forms.CheckBox
    Friend WithEvents rb_DWG As System.Windows.Forms.RadioButton
    Friend WithEvents LayerBlockSet As System.Windows.Forms.Button
    Friend WithEvents Label_Logo As System.Windows.Forms.Label
    Friend WithEvents BtStop As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents rb_both As System.Windows.Forms.RadioButton
    Friend WithEvents RB_PS As System.Windows.Forms.RadioButton
    Friend WithEvents RB_ms As System.Windows.Forms.RadioButton
    Friend WithEvents RB_W As System.Windows.Forms.RadioButton
    Friend WithEvents RB_Z As System.Windows.Forms.RadioButton
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
End Namespace
