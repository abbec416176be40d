' Prepares the data-entry form using the standard event-handler signature. It fills selector lists
' with fixed options and reads family names and concrete material names from the Revit document
' adoc into combo boxes. It then sets up a four-column grid for a station value and x, y, z
' coordinates. Finally, a registration check decides whether Timer1 or Button9 is enabled.
' GroupBox5 and GroupBox7 are enabled here only when their family query returns a non-null array.
Imports Autodesk.Revit.DB
Imports Microsoft.VisualBasic
Imports Autodesk.Revit.DB.Architecture
Imports Autodesk.Revit.UI.Selection
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB.Structure
Imports System.Math
Partial Public Class DataEntryForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Controls declared WithEvents let any method with a Handles clause on them receive their
    ''' events.
    ''' </summary>
    Friend WithEvents TextBox12 As System.Windows.Forms.TextBox
    Friend WithEvents ComboBox7 As System.Windows.Forms.ComboBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents ComboBox15 As System.Windows.Forms.ComboBox
    Friend WithEvents Button14 As System.Windows.Forms.Button
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox13 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox12 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox11 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox10 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox9 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox8 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox7 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox6 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox5 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox4 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents Label38 As System.Windows.Forms.Label
    Friend WithEvents Label99 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ComboBox16 As System.Windows.Forms.ComboBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents TextBox20 As System.Windows.Forms.TextBox
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents TextBox21 As System.Windows.Forms.TextBox
    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents Timer2 As System.Windows.Forms.Timer

    Private Sub InitializeForm(ByVal sender As System.Object, ByVal e As System.EventArgs)
        tip = New System.Windows.Forms.ToolTip()
        ' Records the form size at the moment initialization runs.
        oldsize = Me.Size
        ComboBox1.SelectedIndex = 0
        ComboBox2.SelectedIndex = 0
        ' Setting SelectedIndex to 2 needs at least three items already in ComboBox3 and
        ' ComboBox4, otherwise ArgumentOutOfRangeException is thrown.
        ComboBox3.SelectedIndex = 2
        ComboBox4.SelectedIndex = 2

        ComboBox9.SelectedIndex = 0
        ComboBox12.SelectedIndex = 0
        ComboBox13.SelectedIndex = 0
        ComboBox14.SelectedIndex = 0


        ' Items are appended without clearing first, so running this method twice would list each
        ' option twice.
        ComboBox7.Items.Add("基线")
        ComboBox7.Items.Add("左侧墙 右边")
        ComboBox7.Items.Add("右侧墙 左边")
        ComboBox7.SelectedIndex = 0
        ComboBox8.Items.Add("底板 顶面")
        ComboBox8.SelectedIndex = 0
        ' Default check states; every box not set here keeps its designer value.
        CheckBox1.Checked = True
        CheckBox8.Checked = True
        CheckBox12.Checked = True
        CheckBox13.Checked = True
        RadioButton1.Checked = True

        ' Family lookup by a category name string; when it returns Nothing, ComboBox5 is left
        ' unfilled and GroupBox5 is not enabled by this code.
        Dim familyNamesLine As String() = dabao.GatherFamilyArray(adoc, "结构框架")
        If familyNamesLine IsNot Nothing Then
            dabao.WriteCombobox(ComboBox5, familyNamesLine)
            GroupBox5.Enabled = True
        End If
        ' Second lookup uses the OneLevelBased placement type instead of a name, and feeds
        ' ComboBox10 and GroupBox7 the same way.
        Dim familyNamesModel As String() = dabao.GatherFamilyArray(adoc, FamilyPlacementType.OneLevelBased)
        If familyNamesModel IsNot Nothing Then
            dabao.WriteCombobox(ComboBox10, familyNamesModel)
            GroupBox7.Enabled = True
        End If
        With DataGridView1
            ' Rows can then only be added by code, and clearing the columns first keeps a repeated
            ' call from adding a second set of four columns.
            .AllowUserToAddRows = False
            .Columns.Clear()
            .Columns.Add("桩号", "桩号")
            .Columns.Add("x", "x")
            .Columns.Add("y", "y")
            .Columns.Add("z", "z")
            .ColumnHeadersVisible = True
            .Columns(0).Width = 63
            .Columns(1).Width = 65
            .Columns(2).Width = 65
            .Columns(3).Width = 65
            ' With sorting off on all four columns, clicking a header never reorders the rows, so
            ' they stay in the order code inserted them.
            .Columns(0).SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
            .Columns(1).SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
            .Columns(2).SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
            .Columns(3).SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        End With


        '添加材料类型
        Dim colmaterial As FilteredElementCollector = New FilteredElementCollector(adoc).OfClass(GetType(Material))
        ' InStr returns the 1-based position of the substring or 0, so every material whose name
        ' contains the text at any position is listed.
        For Each item As Material In colmaterial.ToElements()
            If InStr(item.Name, "混凝土") > 0 Then
                ComboBox15.Items.Add(item.Name)
            End If
        Next
        ' Prefers one named material; otherwise selects the first match; with no matches the list
        ' stays empty and SelectedIndex remains -1.
        If ComboBox15.Items.IndexOf("混凝土，现场浇注灰色") <> -1 Then
            ComboBox15.SelectedIndex = ComboBox15.Items.IndexOf("混凝土，现场浇注灰色")
        ElseIf ComboBox15.Items.Count > 0 Then
            ComboBox15.SelectedIndex = 0
        End If
        ' Called after the list is filled so the width can be based on the added names.
        dabao.AutoWidthCombobox(ComboBox15)

        ' The result is compared as the string "2", and exactly one of Timer1 or Button9 is
        ' enabled by this branch.
        If RegClass.findRegisterKind() = "2" Then
            Timer1.Enabled = True
        Else
            Button9.Enabled = True
        End If
    End Sub

End Class
