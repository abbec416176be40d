<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class DataEntryForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents ComboBox1, ComboBox2, ComboBox3, ComboBox4, ComboBox5, ComboBox8, ComboBox9, ComboBox10, ComboBox12, ComboBox13, ComboBox14 As ComboBox
    Friend WithEvents GroupBox5, GroupBox7 As GroupBox
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents Button9 As Button
    Friend tip As ToolTip
    Friend oldsize As Size
    Friend adoc As Autodesk.Revit.DB.Document

    Public Sub New(ByVal document As Autodesk.Revit.DB.Document)
        InitializeComponent()
        adoc = document
    End Sub

    ' Only the window's start-up code is in the files, so the lists hold placeholder choices.
    Private Sub InitializeComponent()
        Dim panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill}
        ComboBox1 = New ComboBox
        ComboBox2 = New ComboBox
        ComboBox3 = New ComboBox
        ComboBox4 = New ComboBox
        ComboBox9 = New ComboBox
        ComboBox12 = New ComboBox
        ComboBox13 = New ComboBox
        ComboBox14 = New ComboBox
        ComboBox7 = New ComboBox
        ComboBox8 = New ComboBox
        ComboBox15 = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
        For Each combo In {ComboBox1, ComboBox2, ComboBox9, ComboBox12, ComboBox13, ComboBox14}
            combo.Items.Add("1")
        Next
        ComboBox3.Items.AddRange({"1", "2", "3"})
        ComboBox4.Items.AddRange({"1", "2", "3"})
        CheckBox1 = New CheckBox With {.Text = "CheckBox1"}
        CheckBox8 = New CheckBox With {.Text = "CheckBox8"}
        CheckBox12 = New CheckBox With {.Text = "CheckBox12"}
        CheckBox13 = New CheckBox With {.Text = "CheckBox13"}
        RadioButton1 = New RadioButton With {.Text = "RadioButton1"}
        ComboBox5 = New ComboBox With {.Location = New Point(10, 20), .Width = 180}
        GroupBox5 = New GroupBox With {.Text = "结构框架", .Size = New Size(200, 56), .Enabled = False}
        GroupBox5.Controls.Add(ComboBox5)
        ComboBox10 = New ComboBox With {.Location = New Point(10, 20), .Width = 180}
        GroupBox7 = New GroupBox With {.Text = "常规模型", .Size = New Size(200, 56), .Enabled = False}
        GroupBox7.Controls.Add(ComboBox10)
        DataGridView1 = New DataGridView With {.Size = New Size(300, 200)}
        Button9 = New Button With {.Text = "Button9", .Enabled = False}
        Timer1 = New Timer
        panel.Controls.AddRange({ComboBox1, ComboBox2, ComboBox3, ComboBox4, ComboBox9, ComboBox12, ComboBox13, ComboBox14, ComboBox7, ComboBox8,
                                 ComboBox15, CheckBox1, CheckBox8, CheckBox12, CheckBox13, RadioButton1, GroupBox5, GroupBox7, DataGridView1, Button9})
        Controls.Add(panel)
        ClientSize = New Size(640, 480)
        AddHandler Load, AddressOf InitializeForm
    End Sub
End Class
