' Turns a list of profile families into diaphragm solids in two stages. BuildDiaphragmTable checks
' the form's start and end stations and plate thickness. It then adds a numbered 横隔板 tab whose
' grid holds one block per ListBox2 entry: a header row and a value row of the profile's editable
' text parameters, read from a temporary instance that is rolled back. BuildDiaphragm walks a grid
' of that layout inside a family document, placing each value row's profile at the DataGridView1
' route point its 序号 names, applying the header's parameters and extruding it. Both read
' DataGridView1 at row 序号 minus one.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Partial Public Class FmBrigeSuper
    Inherits System.Windows.Forms.Form

    Private Sub BuildDiaphragmTable()
        Dim qshengzhuanghao As String = TextBox1.Text
        ' The number before the first colon is the 序号; for example, "12:K3+200" gives 12.
        Dim qishu As Integer = qshengzhuanghao.Split(":")(0)
        Dim zhzhuanghao As String = TextBox2.Text
        Dim zhongxu As Integer = zhzhuanghao.Split(":")(0)
        If qishu <> zhongxu Then
            MessageBox.Show("起终点应相同！", "提示")
            Exit Sub
        End If
        ' Val stops at the first non-numeric character, so empty or text input gives 0 and is
        ' rejected below.
        Dim banhou As Integer = Val(TextBox7.Text)
        If banhou <= 0 Then
            MessageBox.Show("板厚数据有误！", "提示")
            Exit Sub
        End If
        Dim lastTabText As String
        Dim num As Integer
        ' Numbering continues from the last tab: if it reads 横隔板2 the new tab is 横隔板3, and any
        ' other last tab starts the count at 1.
        lastTabText = TabControl1.TabPages(TabControl1.TabCount - 1).Text
        num = 0
        If lastTabText.StartsWith("横隔板") Then
            num = Val(lastTabText.Replace("横隔板", "")) + 1
        Else
            num = 1
        End If
        TabControl1.TabPages.Add("横隔板" & num)
        Dim dgv As New DataGridView
        TabControl1.TabPages(TabControl1.TabCount - 1).Controls.Add(dgv)
        dgv.Size = TabControl1.TabPages(0).Size
        With dgv
            .SelectionMode = DataGridViewSelectionMode.CellSelect
            .ContextMenuStrip = ContextMenuStrip3
            .MultiSelect = False
            .AllowUserToAddRows = False
            .ColumnHeadersVisible = False
            Dim ii As Integer
            ' Thirty columns are made up front so parameter cells from column 6 on can be written
            ' before the real width is known; the grid is trimmed after the loop.
            For ii = 1 To 30
                .Columns.Add("", "")
                .Columns(.ColumnCount - 1).SortMode = DataGridViewColumnSortMode.NotSortable
            Next
            Dim columcount As Integer = 0 'max column count
            For i = 0 To ListBox2.Items.Count - 1

                ' For an entry "空[A][B]", splitting on "]" gives "空[A" and "[B", so the name is A,
                ' the type is B, and the leading 空 marks it hollow.
                Dim zongkuangname As String = ListBox2.Items(i).ToString.Split("]")(0).Replace("空[", "").Replace("[", "")
                Dim zongkuangtype As String = ListBox2.Items(i).ToString.Split("]")(1).Replace("]", "").Replace("[", "")
                Dim shikong As String = ""
                If ListBox2.Items(i).ToString.StartsWith("空") Then
                    shikong = "空心"
                Else
                    shikong = "实心"
                End If
                ' Each entry yields a header row, a value row and, except after the last, a blank
                ' row; headers and blanks read as 0 in column 0, which is how BuildDiaphragm tells
                ' them from value rows.
                .Rows.Add()
                .Rows(.RowCount - 1).Cells(0).Value = "序号"
                .Rows(.RowCount - 1).Cells(1).Value = "桩号"
                .Rows(.RowCount - 1).Cells(2).Value = "实心/空心"
                .Rows(.RowCount - 1).Cells(3).Value = "轮廓族名称"
                .Rows(.RowCount - 1).Cells(4).Value = "轮廓族类型"
                .Rows(.RowCount - 1).Cells(5).Value = "厚度"
                .Rows.Add()
                .Rows(.RowCount - 1).Cells(0).Value = qishu
                ' 序号 is 1-based, so its route row is qishu - 1, whose column 1 is copied as the
                ' station.
                .Rows(.RowCount - 1).Cells(1).Value = DataGridView1.Rows(qishu - 1).Cells(1).Value
                .Rows(.RowCount - 1).Cells(2).Value = shikong
                .Rows(.RowCount - 1).Cells(3).Value = zongkuangname
                .Rows(.RowCount - 1).Cells(4).Value = zongkuangtype
                .Rows(.RowCount - 1).Cells(5).Value = banhou
                Dim sl_cs_param As New ArrayList
                ' The transaction exists only to hold a throwaway instance whose parameters can be
                ' read; it is rolled back below, so the project keeps no instance.
                Dim ta As New Transaction(_revitDocument, "读取实例参数")
                ta.Start()
                Dim famtype = dabao.FindType(_revitDocument, zongkuangname, zongkuangtype)
                Dim oInstance As FamilyInstance = _
                _revitDocument.Create.NewFamilyInstance(XYZ.Zero, famtype, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
                Dim dimp As Parameter
                For Each dimp In oInstance.Parameters
                    ' Only writable parameters in the text group are collected, each as a
                    ' "name:value" string.
                    If dimp.Definition.ParameterGroup = BuiltInParameterGroup.PG_TEXT And Not dimp.IsReadOnly Then
                        sl_cs_param.Add(dimp.Definition.Name & ":" & dimp.AsValueString)
                        ' ComboBox5 gains each new name once, and only while ComboBox6 has items;
                        ' adding one also resets the selection to the first item and enables
                        ' GroupBox3.
                        If ComboBox6.Items.Count > 0 And Not ComboBox5.Items.Contains(dimp.Definition.Name) Then
                            ComboBox5.Items.Add(dimp.Definition.Name)
                            ComboBox5.SelectedIndex = 0
                            GroupBox3.Enabled = True
                        End If
                    End If
                Next
                ' Sorting the whole strings orders them by name, so the header names and the
                ' values below stay in matching columns.
                sl_cs_param.Sort()
                For ig As Integer = 0 To sl_cs_param.Count - 1
                    .Rows(.RowCount - 2).Cells(ig + 6).Value = sl_cs_param(ig).ToString.Split(":")(0)
                    ' The split limit of 2 keeps any colons inside the value.
                    .Rows(.RowCount - 1).Cells(ig + 6).Value = sl_cs_param(ig).ToString.Split(New Char() {":"c}, 2)(1)
                Next
                ' For example, three parameters fill columns 6 to 8, so the grid needs at least 9
                ' columns.
                If sl_cs_param.Count + 6 > columcount Then
                    columcount = sl_cs_param.Count + 6
                End If

                ta.RollBack()
                ta = Nothing
                If i < ListBox2.Items.Count - 1 Then
                    .Rows.Add()
                End If
            Next
            ' Drops the unused columns of the 30; with an empty ListBox2 the count stays 0.
            dgv.ColumnCount = columcount
            dgv.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        End With
        ' Clearing the inputs readies the form for the next tab.
        ListBox2.Items.Clear()
        TextBox1.Text = ""
        TextBox2.Text = ""
        CheckBox1.Checked = False
    End Sub

    ''' <summary>
    ''' Builds a 横隔板 tab into the family. Each profile row is placed at its route point less the
    ''' reference point, turned by the route's angle less the direction offset, given the header's
    ''' parameters, and extruded as thick as its 厚度 (mm) along the profile plane's normal.
    ''' </summary>
    Private Function BuildDiaphragm(ByVal as_type As String, ByVal doc As Document, ByVal fmly_para As FamilyParameter, _
                                    ByVal dgv As DataGridView, ByVal jwx As Double, ByVal td_pt As XYZ, _
                                    ByVal frmsp As ProgressForm, ByVal trans As TransactionGroup, ByVal stpw As Stopwatch) As Document
        ' trans_HG is committed and restarted many times inside the caller's TransactionGroup, so
        ' rolling back trans on any failure undoes everything built here.
        Dim trans_HG As New Transaction(doc, "插入横隔板")
        trans_HG.Start()
        dabao.IgnoreError(trans_HG)
        Dim stl As Integer = 0
        ' Header rows (序号) and the blank rows between blocks read as 0; header cells from column 6
        ' on name the parameters of the rows below them.
        For i As Integer = 0 To dgv.RowCount - 1
            If Val(dgv.Rows(i).Cells(0).Value) = 0 Then
                stl = i
            Else
                Dim type_gj, bh As String
                type_gj = dgv.Rows(i).Cells(3).Value
                bh = dgv.Rows(i).Cells(4).Value
                ' A missing profile family is loaded from the project; the open transaction is
                ' committed first so doc is not mid-transaction during the load, then restarted
                ' with the same error handling.
                If dabao.FindFamily(doc, type_gj) Is Nothing Then
                    trans_HG.Commit()
                    Dim profile_doc As Document = _revitDocument.EditFamily(dabao.FindFamily(_revitDocument, type_gj))
                    profile_doc.LoadFamily(doc)
                    profile_doc.Close(False)
                    trans_HG.Start()
                    dabao.IgnoreError(trans_HG)
                End If
                Dim num As Integer = Val(dgv.Rows(i).Cells(0).Value)
                Dim x, y, z As Double
                ' DataGridView1 columns 2 to 4 hold the route point, passed through dwzh with 米
                ' and shifted by td_pt so the family is placed relative to the reference point.
                x = dabao.dwzh(Val(DataGridView1.Rows(num - 1).Cells(2).Value), "米") - td_pt.X
                y = dabao.dwzh(Val(DataGridView1.Rows(num - 1).Cells(3).Value), "米") - td_pt.Y
                z = dabao.dwzh(Val(DataGridView1.Rows(num - 1).Cells(4).Value), "米") - td_pt.Z
                Dim fmly_inst As FamilyInstance = doc.FamilyCreate.NewFamilyInstance(New XYZ(x, y, z), dabao.FindType(doc, type_gj, bh), _
                                                                                     Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
                ' The axis is vertical through the placement point; for example, a column 5 angle
                ' of 1.2 with jwx 0.2 turns the instance by 1.0 radian.
                ElementTransformUtils.RotateElement(doc, fmly_inst.Id, Line.CreateBound(New XYZ(x, y, 0), New XYZ(x, y, 1)), _
                                                    Val(DataGridView1.Rows(num - 1).Cells(5).Value) - jwx)
                For m As Integer = 6 To dgv.ColumnCount - 1
                    ' Blank header cells are skipped, so shorter blocks don't set unnamed
                    ' parameters.
                    If dgv.Rows(stl).Cells(m).Value <> "" Then
                        fmly_inst.Parameter(dgv.Rows(stl).Cells(m).Value).SetValueString(dgv.Rows(i).Cells(m).Value)
                    End If
                Next
                trans_HG.Commit()
                ' The progress form is disposed when the user closes it, which DoEvents below
                ' allows. That counts as a cancel: the whole group is rolled back, the family
                ' closes unsaved, and Nothing is returned.
                If frmsp.IsDisposed = True Then
                    trans.RollBack()
                    doc.Close(False)
                    Return Nothing
                End If
                trans_HG.Start()
                dabao.IgnoreError(trans_HG)
                Dim pl As Plane = Nothing
                ' GetProfileLoop also fills pl by reference; an empty array means the profile is
                ' not a closed loop.
                Dim ra As ReferenceArray = GetProfileLoop(doc, fmly_inst, pl)
                If ra.IsEmpty = True Then
                    trans_HG.Commit()
                    trans.RollBack()
                    MessageBox.Show("建模失败：以下轮廓不是闭合的环！" & vbCrLf & vbCrLf & type_gj & "：" & bh, "提示")
                    doc.Close(False)
                    Return Nothing
                End If
                ' The extrusion vector is the profile plane's normal scaled to the row's 厚度 in 毫米,
                ' so the solid grows to one side of the profile.
                Dim thickness As XYZ = pl.Normal.Multiply(dabao.dwzh(Val(dgv.Rows(i).Cells(5).Value), "毫米"))
                Try
                    ' 空心 rows become void forms; solid forms get their material bound to
                    ' fmly_para.
                    If dgv.Rows(i).Cells(2).Value = "空心" Then
                        doc.FamilyCreate.NewExtrusionForm(False, ra, thickness)
                    Else
                        Dim fm_inst As Autodesk.Revit.DB.Form = doc.FamilyCreate.NewExtrusionForm(True, ra, thickness)
                        doc.FamilyManager.AssociateElementParameterToFamilyParameter(fm_inst.Parameter(BuiltInParameter.MATERIAL_ID_PARAM), fmly_para)
                    End If
                Catch ex As Exception
                    trans_HG.Commit()
                    trans.RollBack()
                    MessageBox.Show("建模失败：以下横隔板无法拉伸！" & vbCrLf & vbCrLf & type_gj & "：" & bh, "提示")
                    doc.Close(False)
                    Return Nothing
                End Try
                ' The elapsed time is shown without its fraction, so "00:01:23.4560000" shows as
                ' "00:01:23".
                frmsp.Label1.Text = Trim(stpw.Elapsed.ToString.Split(".")(0))
                Application.DoEvents()
            End If
        Next
        ' The bar advances once per grid, not once per row.
        frmsp.ProgressBar1.Value += 1
        ' The extrusions stand on model curves of their own, so the profile families can go.
        For Each ss As String In dabao.GatherFamilyArray(doc, "常规模型")
            doc.Delete(dabao.FindFamily(doc, ss).Id)
        Next
        Try
            ' Any exception from adding the as_type type is swallowed, so the document is still
            ' returned.
            doc.FamilyManager.NewType(as_type)
        Catch ex As Exception

        End Try
        trans_HG.Commit()
        Return doc
    End Function

End Class
