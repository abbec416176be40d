<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FmBrigeSuper
    Inherits System.Windows.Forms.Form

    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents 起终点ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As ToolStripMenuItem
    Friend WithEvents ContextMenuStrip2 As ContextMenuStrip
    Friend WithEvents 清空ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents 删除ToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ContextMenuStrip3 As ContextMenuStrip
    Friend WithEvents Button2, Button3, Button4, Button5, Button6, Button7, Button8 As Button
    Friend WithEvents GroupBox1, GroupBox3 As GroupBox
    Friend WithEvents RadioButton1, RadioButton2, RadioButton3 As RadioButton
    Friend WithEvents TextBox1, TextBox2, TextBox3, TextBox4, TextBox7 As TextBox
    Friend WithEvents Label2, Label3, Label5, Label6, Label8, Label12, Label13 As Label
    Friend WithEvents ComboBox1, ComboBox2, ComboBox3, ComboBox4, ComboBox5, ComboBox6 As ComboBox
    Friend WithEvents CheckBox1, CheckBox2 As CheckBox
    Friend WithEvents ListBox2 As ListBox
    Friend WithEvents TabControl1 As TabControl

    Private Sub InitializeComponent()
        起终点ToolStripMenuItem = New ToolStripMenuItem("起终点")
        ToolStripMenuItem1 = New ToolStripMenuItem("ToolStripMenuItem1")
        ToolStripMenuItem2 = New ToolStripMenuItem("ToolStripMenuItem2")
        ContextMenuStrip1 = New ContextMenuStrip
        ContextMenuStrip1.Items.AddRange({起终点ToolStripMenuItem, ToolStripMenuItem1, ToolStripMenuItem2})
        清空ToolStripMenuItem = New ToolStripMenuItem("清空")
        删除ToolStripMenuItem = New ToolStripMenuItem("删除")
        ContextMenuStrip2 = New ContextMenuStrip
        ContextMenuStrip2.Items.AddRange({清空ToolStripMenuItem, 删除ToolStripMenuItem})
        ContextMenuStrip3 = New ContextMenuStrip

        ' The route: one row a station, 1-based 序号, X, Y and Z in metres, 方位角 in radians.
        DataGridView1 = New DataGridView With {.Location = New Point(12, 12), .Size = New Size(440, 282),
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .ContextMenuStrip = ContextMenuStrip1,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
        For Each header In {"序号", "桩号", "X", "Y", "Z", "方位角"}
            DataGridView1.Columns.Add(header, header)
        Next
        Button2 = New Button With {.Text = "Button2", .Location = New Point(12, 300), .Enabled = False}
        Button3 = New Button With {.Text = "Button3", .Location = New Point(100, 300), .Enabled = False}

        ' RadioButton3 stays outside GroupBox1, so choosing it leaves RadioButton1's choice standing.
        RadioButton1 = New RadioButton With {.Text = "横断面", .Location = New Point(10, 20), .AutoSize = True, .Checked = True}
        RadioButton2 = New RadioButton With {.Text = "起终点和轮廓", .Location = New Point(120, 20), .AutoSize = True}
        TextBox1 = New TextBox With {.Location = New Point(10, 50), .Width = 420}
        TextBox2 = New TextBox With {.Location = New Point(10, 80), .Width = 420}
        GroupBox1 = New GroupBox With {.Text = "起终点", .Location = New Point(12, 330), .Size = New Size(440, 112)}
        GroupBox1.Controls.AddRange({RadioButton1, RadioButton2, TextBox1, TextBox2})

        Label5 = New Label With {.Text = "轮廓族/类型", .Location = New Point(470, 14), .AutoSize = True}
        ComboBox1 = New ComboBox With {.Location = New Point(540, 10), .Width = 130, .DropDownStyle = ComboBoxStyle.DropDownList}
        ComboBox2 = New ComboBox With {.Location = New Point(680, 10), .Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' AutoSize keeps the button as wide as its text whatever Size is set.
        Button4 = New Button With {.Text = "+ 轮廓", .Location = New Point(540, 66), .AutoSize = True}
        CheckBox1 = New CheckBox With {.Text = "空心", .Location = New Point(470, 66), .AutoSize = True}
        ListBox2 = New ListBox With {.Location = New Point(470, 98), .Size = New Size(410, 108), .ContextMenuStrip = ContextMenuStrip2}
        RadioButton3 = New RadioButton With {.Text = "横隔板 板厚(mm)", .Location = New Point(470, 214), .AutoSize = True, .Enabled = False}
        TextBox7 = New TextBox With {.Location = New Point(600, 212), .Width = 100}
        CheckBox2 = New CheckBox With {.Text = "CheckBox2", .Location = New Point(470, 242), .AutoSize = True}
        Label12 = New Label With {.Text = "Label12", .Location = New Point(570, 244), .AutoSize = True}
        Label13 = New Label With {.Text = "Label13", .Location = New Point(700, 244), .AutoSize = True}
        Label2 = New Label With {.Text = "名称", .Location = New Point(470, 272), .AutoSize = True}
        TextBox3 = New TextBox With {.Location = New Point(540, 268), .Width = 340}
        Label3 = New Label With {.Text = "注释", .Location = New Point(470, 300), .AutoSize = True}
        TextBox4 = New TextBox With {.Location = New Point(540, 296), .Width = 340}
        Label6 = New Label With {.Text = "材质", .Location = New Point(470, 328), .AutoSize = True}
        ComboBox3 = New ComboBox With {.Location = New Point(540, 324), .Width = 150, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' In route mode CheckBox1 moves to Label8's column on Button5's row, which stays free.
        Label8 = New Label With {.Text = "前进方向", .Location = New Point(700, 328), .AutoSize = True}
        ComboBox4 = New ComboBox With {.Location = New Point(780, 324), .Width = 100, .DropDownStyle = ComboBoxStyle.DropDownList}
        ComboBox4.Items.AddRange({"向前", "向后", "向左", "向右"})
        Button5 = New Button With {.Text = "参数表", .Location = New Point(470, 358)}
        Button6 = New Button With {.Text = "建模", .Location = New Point(560, 358), .Enabled = False}
        Button7 = New Button With {.Text = "Button7", .Location = New Point(470, 388), .Enabled = False}
        Button8 = New Button With {.Text = "Button8", .Location = New Point(560, 388), .Enabled = False}
        ComboBox5 = New ComboBox With {.Location = New Point(10, 20), .Width = 160, .DropDownStyle = ComboBoxStyle.DropDownList}
        ComboBox6 = New ComboBox With {.Location = New Point(10, 48), .Width = 160, .DropDownStyle = ComboBoxStyle.DropDownList}
        GroupBox3 = New GroupBox With {.Text = "GroupBox3", .Location = New Point(700, 384), .Size = New Size(180, 80), .Enabled = False}
        GroupBox3.Controls.AddRange({ComboBox5, ComboBox6})

        TabControl1 = New TabControl With {.Location = New Point(12, 470), .Size = New Size(868, 230)}

        Controls.AddRange({DataGridView1, Button2, Button3, GroupBox1, Label5, ComboBox1, ComboBox2, Button4, CheckBox1,
                           ListBox2, RadioButton3, TextBox7, CheckBox2, Label12, Label13, Label2, TextBox3, Label3, TextBox4,
                           Label6, ComboBox3, Label8, ComboBox4, Button5, Button6, Button7, Button8, GroupBox3, TabControl1})
        ClientSize = New Size(892, 712)
        StartPosition = FormStartPosition.CenterScreen
    End Sub
End Class
