' Builds editable parameter tables, one grid per tab page of TabControl1, from the profile entries
' queued in ListBox2 and the station rows of DataGridView1. The usual path starts with the user
' selecting a block of rows in DataGridView1. The menu-opening handler enables or disables items
' for that selection, and FillRangeFromSelection writes the first and last rows into TextBox1 and
' TextBox2. Button5 then validates the inputs and builds the grids for the chosen mode. To read
' each profile family's editable geometry parameters, it places a temporary instance inside a
' transaction that is rolled back. Afterwards it clears the queue and locks the naming inputs for
' the next group.
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Windows.Forms
Imports dog_net_windows._dog1
Imports System.IO
Imports Autodesk.Revit
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.Analysis
Imports System.Linq

Partial Public Class FmBrigeSuper
    Inherits System.Windows.Forms.Form

#Region "添加起终点组"
    ''' <summary>
    ''' Validates everything before touching TabControl1, so a failed check leaves no partial tab
    ''' behind. RadioButton3 hands off to BuildDiaphragmTable. RadioButton1 adds one tab per
    ''' ListBox2 entry, with one row per station. The remaining mode adds a single tab that stacks
    ''' every entry as its own block of rows.
    ''' </summary>
    Private Sub CreateParameterTables(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        If RadioButton1.Checked = True Then
            If TextBox1.Text = "" Or TextBox2.Text = "" Then
                MessageBox.Show("无起终点数据！", "提示")
                Exit Sub
            End If
            ' Only the number before the first colon is compared. For example, "12:..." against
            ' "8:..." compares 12 with 8 and stops the action, because the end row comes before
            ' the start row.
            If Val(TextBox2.Text.Split(":"c)(0)) < Val(TextBox1.Text.Split(":"c)(0)) Then
                MessageBox.Show("终点小于起点！", "提示")
                Exit Sub
            End If
        End If

        If ListBox2.Items.Count = 0 Then
            MessageBox.Show("无轮廓数据！", "提示")
            Exit Sub
        End If
        If TextBox3.Text = "" Then
            MessageBox.Show("名称不能为空！", "提示")
            Exit Sub
        End If
        If dabao.FindFamily(_revitDocument, TextBox3.Text) IsNot Nothing Then
            MessageBox.Show("项目中已含有名为 " & TextBox3.Text & " 的常规模型族！", "提示")
            Exit Sub
        End If
        If dabao.HasInvalidFileNameChar(TextBox3.Text) Then
            MessageBox.Show("命名不能包含下列字符：" & vbCrLf & "\ : ; / { } [ ] | < > * ? ` ~ """)
            Exit Sub
        End If
        ' For roads, one family per profile is named name_family_type, and a range group makes one
        ' family named after its tab, name_形体N. All of these names are checked before any table
        ' is built, so a clash stops the whole action.
        If _projectCategory = "道路" Then
            For i = 0 To ListBox2.Items.Count - 1 Step 1
                Dim A As String = ListBox2.Items(i).Split("][")(0).Replace("空[", "").Replace("[", "")
                Dim b As String = ListBox2.Items(i).Split("][")(1).Replace("]", "").Replace("[", "")
                Dim 族名 = TextBox3.Text & "_" & A & "_" & b
                ' In range-group mode every entry maps to the same name, the one the new tab will
                ' get, so the check repeats that single name.
                If RadioButton2.Checked And Not RadioButton3.Checked Then 族名 = TextBox3.Text & "_形体" & (TabControl1.TabPages.Count + 1)
                If dabao.FindFamily(_revitDocument, 族名) IsNot Nothing Then
                    MessageBox.Show("项目中已含有名为 " & 族名 & " 的常规模型族！", "提示")
                    Exit Sub
                End If
            Next
        End If
        If RadioButton3.Checked = True Then
            BuildDiaphragmTable()
        ElseIf RadioButton1.Checked = True Then
            ' These are 1-based row numbers from FillRangeFromSelection's text. For example, 3 and
            ' 5 copy the stations of DataGridView1 rows at indices 2, 3 and 4 into three rows.
            Dim 起 As Integer = CInt(TextBox1.Text.Split(":"c)(0)), 止 As Integer = CInt(TextBox2.Text.Split(":"c)(0))
            For i = 0 To ListBox2.Items.Count - 1 Step 1
                TabControl1.TabPages.Add(ListBox2.Items(i))
                Dim 表 As New DataGridView
                TabControl1.TabPages(TabControl1.TabPages.Count - 1).Controls.Add(表)
                表.Size = TabControl1.TabPages(0).Size
                With 表
                    .SelectionMode = DataGridViewSelectionMode.CellSelect
                    .ContextMenuStrip = ContextMenuStrip3
                    .MultiSelect = False
                    .AllowUserToAddRows = False
                    .Columns.Add("序号", "序号")
                    .Columns.Add("桩号", "桩号")
                    .Columns.Add("自定义轮廓方向(左)", "自定义轮廓方向(左)")
                    .ColumnHeadersVisible = True
                    .Columns(0).Width = 43
                    .Columns(1).Width = 70
                    .Columns(2).Width = 65
                    .Columns(0).SortMode = DataGridViewColumnSortMode.NotSortable
                    .Columns(1).SortMode = DataGridViewColumnSortMode.NotSortable
                    .Columns(2).SortMode = DataGridViewColumnSortMode.NotSortable
                    For j = 起 - 1 To 止 - 1
                        .Rows.Add()
                        .Rows(.RowCount - 1).Cells(0).Value = j + 1
                        .Rows(.RowCount - 1).Cells(1).Value = DataGridView1.Rows(j).Cells(1).Value
                    Next
                    ' An entry such as "空[Box][T1]" splits on "]" into "空[Box", "[T1" and "",
                    ' which gives the family "Box" and the type "T1".
                    Dim 族名 As String = ListBox2.Items(i).ToString.Split("]"c)(0).Replace("空[", "").Replace("[", "")
                    Dim 类型名 As String = ListBox2.Items(i).ToString.Split("]"c)(1).Replace("]", "").Replace("[", "")
                    Dim 参数实例 As New ArrayList
                    ' Placing an instance modifies the Revit document and so needs an open
                    ' transaction. Rolling it back afterwards discards the instance, so reading
                    ' the parameters leaves the model unchanged.
                    Dim 事务 As New Transaction(_revitDocument, "读取实例参数")
                    事务.Start()
                    Dim 族类型 As FamilySymbol = dabao.FindType(_revitDocument, 族名, 类型名)
                    ' Instance parameters are only readable from a placed instance, so a throwaway
                    ' one is created at the origin from the found type.
                    Dim f As FamilyInstance = _revitDocument.Create.NewFamilyInstance(XYZ.Zero, 族类型, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
                    For Each p As Parameter In f.Parameters
                        If p.Definition.ParameterGroup = BuiltInParameterGroup.PG_GEOMETRY And p.IsReadOnly = False Then
                            参数实例.Add(p.Definition.Name & ":" & p.AsValueString)
                            ' Parameter names are collected into ComboBox5 only when ComboBox6
                            ' already holds items. Each new name resets the selection to the first
                            ' entry and enables GroupBox3.
                            If ComboBox6.Items.Count > 0 And ComboBox5.Items.Contains(p.Definition.Name) = False Then
                                ComboBox5.Items.Add(p.Definition.Name)
                                ComboBox5.SelectedIndex = 0
                                GroupBox3.Enabled = True
                            End If
                        End If
                    Next
                    参数实例.Sort()
                    ' The list is sorted by its "name:value" text, so columns appear roughly in
                    ' name order. Each parameter becomes one column, and every station row starts
                    ' with the family's current value as a default that the user can edit.
                    For j = 0 To 参数实例.Count - 1 Step 1
                        .Columns.Add(参数实例(j).ToString.Split(":")(0), 参数实例(j).ToString.Split(":")(0))
                        For k = 0 To .RowCount - 1 Step 1
                            .Rows(k).Cells(.ColumnCount - 1).Value = 参数实例(j).ToString.Split(":")(1)
                        Next
                    Next
                    事务.RollBack()
                    事务 = Nothing
                    .ColumnHeadersHeight = 40
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
                    .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                End With
            Next
        Else
            ' Outside road projects, the tab name records whether CheckBox1 marked this shape as
            ' hollow or solid.
            Dim 空心 As String = ""
            If CheckBox1.Checked = True Then
                空心 = "空心"
            Else
                空心 = "实心"
            End If
            If _projectCategory = "道路" Then
                TabControl1.TabPages.Add("形体" & (TabControl1.TabPages.Count + 1))
            Else
                TabControl1.TabPages.Add("形体" & (TabControl1.TabPages.Count + 1) & "_" & 空心)
            End If
            Dim 表 As New DataGridView
            TabControl1.TabPages(TabControl1.TabPages.Count - 1).Controls.Add(表)
            表.Size = TabControl1.TabPages(0).Size
            With 表
                .SelectionMode = DataGridViewSelectionMode.CellSelect
                .ContextMenuStrip = ContextMenuStrip3
                .MultiSelect = False
                .AllowUserToAddRows = False
                .ColumnHeadersVisible = False
                Dim 最大层 As Integer = 0
                ' Thirty unnamed columns give room for the widest block. The count is cut back to
                ' the widest block actually used once all entries are laid out.
                For j = 1 To 30 Step 1
                    .Columns.Add("", "")
                    .Columns(.ColumnCount - 1).SortMode = DataGridViewColumnSortMode.NotSortable
                Next
                ' Each entry becomes a block made of a label row followed by its data rows. From
                ' the second entry on, an extra empty row is added first to separate the blocks.
                For j = 0 To ListBox2.Items.Count - 1 Step 1
                    If j <> 0 Then
                        .Rows.Add()
                    End If
                    ' Entries here look like "3,5:[A][B]". That one yields start 3, end 5, family
                    ' "A" and type "B", and it produces data rows for stations 3 to 5.
                    Dim 起点 As Integer = Val(ListBox2.Items(j).ToString.Split(":")(0).Split(",")(0))
                    Dim 止点 As Integer = Val(ListBox2.Items(j).ToString.Split(":")(0).Split(",")(1))
                    Dim 族名 As String = ListBox2.Items(j).ToString.Split(":")(1).Split("]")(0).Replace("空[", "").Replace("[", "")
                    Dim 类型名 As String = ListBox2.Items(j).ToString.Split(":")(1).Split("]")(1).Replace("]", "").Replace("[", "")
                    .Rows.Add()
                    .Rows(.RowCount - 1).Cells(0).Value = "序号"
                    .Rows(.RowCount - 1).Cells(1).Value = "桩号"
                    .Rows(.RowCount - 1).Cells(2).Value = "自定义轮廓方向(左)"
                    .Rows(.RowCount - 1).Cells(3).Value = "轮廓族名称"
                    .Rows(.RowCount - 1).Cells(4).Value = "轮廓族类型"
                    Dim 行索引 As New ArrayList
                    ' An end of 0 marks a single-station entry, so only the start row is added.
                    If 止点 = 0 Then
                        .Rows.Add()
                        .Rows(.RowCount - 1).Cells(0).Value = 起点
                        .Rows(.RowCount - 1).Cells(1).Value = DataGridView1.Rows(起点 - 1).Cells(1).Value
                        .Rows(.RowCount - 1).Cells(3).Value = 族名
                        .Rows(.RowCount - 1).Cells(4).Value = 类型名
                        行索引.Add(.RowCount - 1)
                    Else
                        For k = 起点 - 1 To 止点 - 1 Step 1
                            .Rows.Add()
                            .Rows(.RowCount - 1).Cells(0).Value = k + 1
                            .Rows(.RowCount - 1).Cells(1).Value = DataGridView1.Rows(k).Cells(1).Value
                            .Rows(.RowCount - 1).Cells(3).Value = 族名
                            .Rows(.RowCount - 1).Cells(4).Value = 类型名
                            行索引.Add(.RowCount - 1)
                        Next
                    End If
                    Dim 参数实例 As New ArrayList
                    Dim 事务 As New Transaction(_revitDocument, "读取实例参数")
                    事务.Start()
                    ' Cells 0 to 4 hold the fixed labels, so parameters start at cell 5. Counting
                    ' from 5 gives this block's total column count. For example, three parameters
                    ' end with 8.
                    Dim 计数 As Integer = 5
                    Dim 族类型 As FamilySymbol = dabao.FindType(_revitDocument, 族名, 类型名)
                    Dim f As FamilyInstance = _revitDocument.Create.NewFamilyInstance(XYZ.Zero, 族类型, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
                    For Each p As Parameter In f.Parameters
                        If p.Definition.ParameterGroup = BuiltInParameterGroup.PG_GEOMETRY And p.IsReadOnly = False Then
                            参数实例.Add(p.Definition.Name & ":" & p.AsValueString)
                            If ComboBox6.Items.Count > 0 And ComboBox5.Items.Contains(p.Definition.Name) = False Then
                                ComboBox5.Items.Add(p.Definition.Name)
                                ComboBox5.SelectedIndex = 0
                                GroupBox3.Enabled = True
                            End If
                        End If
                    Next
                    参数实例.Sort()
                    For k = 0 To 参数实例.Count - 1 Step 1
                        ' The parameter name goes into the label row just above the block's first
                        ' data row, and the value goes under it in every data row of the block.
                        .Rows(行索引(0) - 1).Cells(k + 5).Value = 参数实例(k).ToString.Split(":")(0)
                        For l = 0 To 行索引.Count - 1 Step 1
                            .Rows(行索引(l)).Cells(k + 5).Value = 参数实例(k).ToString.Split(":")(1)
                        Next
                        计数 = 计数 + 1
                    Next
                    If 计数 > 最大层 Then
                        最大层 = 计数
                    End If
                    事务.RollBack()
                    事务 = Nothing
                Next
                ' This drops the unused placeholder columns. For example, blocks needing 8 and 11
                ' columns leave 11.
                .ColumnCount = 最大层
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
            End With
        End If


        ' After a station-range build, non-bridge projects lock GroupBox1, and bridge projects
        ' move the mode on to RadioButton3.
        If RadioButton1.Checked = True And _projectCategory <> "桥梁" Then
            GroupBox1.Enabled = False
        End If
        If RadioButton1.Checked = True And _projectCategory = "桥梁" Then
            RadioButton3.Checked = True
        End If


        ' The queue and the range inputs are reset so the next group starts empty.
        ListBox2.Items.Clear()

        TextBox1.Text = ""

        TextBox2.Text = ""

        CheckBox1.Checked = False

        Button6.Enabled = True
        Button7.Enabled = True
        Button8.Enabled = True

        Label2.Enabled = False
        Label3.Enabled = False
        Label6.Enabled = False
        Label8.Enabled = False

        ' The name and related inputs are locked after the first group, so later groups keep the
        ' same name prefix that the family-name checks rely on.
        TextBox3.Enabled = False
        TextBox4.Enabled = False
        ComboBox3.Enabled = False
        ComboBox4.Enabled = False
        RadioButton3.Enabled = True
    End Sub
#End Region
#Region "起终点"
    ''' <summary>
    ''' Toggles the add-button caption and moves CheckBox1 between two anchor positions according to
    ''' the mode. Tunnel projects also hide CheckBox2 and its labels in range mode and clear it so
    ''' that a hidden tick cannot linger.
    ''' </summary>
    Private Sub UpdateLayoutForRouteMode(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        If RadioButton2.Checked = True Then
            Button4.Text = "+ 起终点和轮廓"
            Button4.Size = New System.Drawing.Size(10, 10)
            CheckBox1.Location = New System.Drawing.Point(Label8.Location.X, Button5.Location.Y)
            If _projectCategory = "隧道" Then
                CheckBox2.Checked = False
                CheckBox2.Visible = False
                Label12.Visible = False
                Label13.Visible = False
            End If
        Else
            Button4.Text = "+ 轮廓"
            Button4.Size = New System.Drawing.Size(10, 10)
            CheckBox1.Location = New System.Drawing.Point(Label5.Location.X, Button4.Location.Y)
            If _projectCategory = "隧道" Then
                CheckBox2.Visible = True
                Label12.Visible = True
                Label13.Visible = True
            End If
        End If
    End Sub
#End Region
#Region "弹出菜单"
    ''' <summary>
    ''' Enables the first menu item for any contiguous selection. The other two items and
    ''' Button2/Button3 are enabled only when exactly one row is selected.
    ''' </summary>
    Private Sub UpdateContextMenuState(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        Dim length = DataGridView1.SelectedRows.Count '获取选中行的数量
        Dim arry As New ArrayList
        For i = 0 To length - 1 Step 1
            arry.Add(DataGridView1.SelectedRows(i).Index)
        Next
        arry.Sort()
        ' With no row selected A and b are 0, and the block test below disables everything.
        Dim A = If(length = 0, 0, arry(0))
        Dim b = If(length = 0, 0, arry(arry.Count - 1))
        If length <> 1 Then
            ContextMenuStrip1.Items(0).Enabled = True
            ContextMenuStrip1.Items(1).Enabled = False
            ContextMenuStrip1.Items(2).Enabled = False
            Button2.Enabled = False
            Button3.Enabled = False
        Else
            ContextMenuStrip1.Items(0).Enabled = True
            ContextMenuStrip1.Items(1).Enabled = True
            ContextMenuStrip1.Items(2).Enabled = True
            Button2.Enabled = True
            Button3.Enabled = True
        End If
        ' A selection is contiguous when its sorted indices span exactly its count. For example,
        ' rows 2, 3 and 4 give 4 - 2 = 2 = 3 - 1 and pass, while rows 2 and 4 give 2 ≠ 1 and
        ' disable everything.
        If b - A <> length - 1 Then
            ContextMenuStrip1.Items(0).Enabled = False
            ContextMenuStrip1.Items(1).Enabled = False
            ContextMenuStrip1.Items(2).Enabled = False
            Button2.Enabled = False
            Button3.Enabled = False
        End If
    End Sub
#End Region

#Region "添加起终点"
    ''' <summary>
    ''' Reads the lowest and highest selected row indices, whatever order the rows were selected in,
    ''' and needs at least one selected row.
    ''' </summary>
    Private Sub FillRangeFromSelection(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 起终点ToolStripMenuItem.Click
        Dim length = DataGridView1.SelectedRows.Count '获取选中行的数量  
        Dim arry As New ArrayList
        For i = 0 To length - 1 Step 1
            arry.Add(DataGridView1.SelectedRows(i).Index)
        Next
        arry.Sort()
        Dim A = arry(0)
        Dim b = arry(arry.Count - 1)
        ' The text is "column0:column1,column2,column3,column4". CreateParameterTables reads only
        ' the part before the colon as the row number.
        TextBox1.Text = DataGridView1.Rows(A).Cells(0).Value & ":" & DataGridView1.Rows(A).Cells(1).Value & "," & DataGridView1.Rows(A).Cells(2).Value & "," & DataGridView1.Rows(A).Cells(3).Value & "," & DataGridView1.Rows(A).Cells(4).Value
        TextBox2.Text = DataGridView1.Rows(b).Cells(0).Value & ":" & DataGridView1.Rows(b).Cells(1).Value & "," & DataGridView1.Rows(b).Cells(2).Value & "," & DataGridView1.Rows(b).Cells(3).Value & "," & DataGridView1.Rows(b).Cells(4).Value
    End Sub
#End Region

End Class
