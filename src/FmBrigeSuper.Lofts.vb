' Builds a bridge superstructure as an adaptive generic model family. CreateBridgeFamily opens a
' family document from a template and runs all work inside one transaction group. It passes each
' tab's grid to a builder. BuildLoftFamily places profile family instances at numbered points from
' DataGridView1, turns each into a closed loop of model curves with GetProfileLoop, and lofts the
' loops into a solid or void form. A builder that fails, or that finds the progress form closed,
' rolls back the group, closes the document and returns Nothing, which ends the tab loop. The
' ListBox2 handlers keep the list of chosen profile entries.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.Structure
Imports Autodesk.Revit.UI.Selection
Imports dog_net_windows.RalleVan.dotNET.Windows
Imports dog_net_windows.RalleVan.dotNET.autodesk.windows
Partial Public Class FmBrigeSuper
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only read in BuildLoftFamily. When it equals "道路", every loft is solid regardless of the tab
    ''' name.
    ''' </summary>
    Private _projectCategory As String

    ''' <summary>
    ''' Returns the same document on success, or Nothing after rolling back trans and closing doc.
    ''' Callers must stop using doc once Nothing comes back.
    ''' </summary>
    Private Function BuildLoftFamily(ByVal doc As Document, ByVal fmly_para As FamilyParameter, _
                                  ByVal dgv As DataGridView, ByVal tab_name As String, ByVal trans As TransactionGroup, _
                                  ByVal frmsp As ProgressForm, ByVal stpw As Stopwatch, ByVal jwx As Double, ByVal td_pt As XYZ, _
                                  ByVal as_type As String) As Document
        ' Solid unless the tab name's second underscore-separated part says otherwise. Only "空心"
        ' there produces a void loft, so the tab name needs at least one underscore when the
        ' category is not "道路".
        Dim shixk As String = "实"
        If _projectCategory <> "道路" Then
            shixk = tab_name.Split("_")(1)
        End If
        Dim ra_ar As New ReferenceArrayArray
        Dim trans_LC As New Transaction(doc, "插入轮廓")
        trans_LC.Start()
        dabao.IgnoreError(trans_LC)
        Dim stl As Integer = 0
        ' A row whose first cell evaluates to zero is not a point. Its index is kept in stl, and
        ' its cells from column 5 onward name the instance parameters that the following rows fill
        ' in.
        For i As Integer = 0 To dgv.RowCount - 1
            If Val(dgv.Rows(i).Cells(0).Value) = 0 Then
                stl = i
            Else
                Dim type_gj, bh As String
                type_gj = dgv.Rows(i).Cells(3).Value
                bh = dgv.Rows(i).Cells(4).Value
                ' A profile family missing from doc is copied in from the project document. The
                ' open transaction is committed first and reopened after the load, so the load
                ' happens outside it.
                If dabao.FindFamily(doc, type_gj) Is Nothing Then
                    trans_LC.Commit()
                    Dim fmly As Family = dabao.FindFamily(_revitDocument, type_gj)
                    Dim nfmly_doc As Document = _revitDocument.EditFamily(fmly)
                    nfmly_doc.LoadFamily(doc)
                    nfmly_doc.Close(False)
                    trans_LC.Start()
                    dabao.IgnoreError(trans_LC)
                End If
                ' The first cell is a 1-based row number into DataGridView1. Columns 2 to 4 of
                ' that row hold metre coordinates, offset by td_pt so the family is placed
                ' relative to the reference point.
                Dim num As Integer = Val(dgv.Rows(i).Cells(0).Value)
                Dim x, y, z As Double
                x = dabao.dwzh(Val(DataGridView1.Rows(num - 1).Cells(2).Value), "米") - td_pt.X
                y = dabao.dwzh(Val(DataGridView1.Rows(num - 1).Cells(3).Value), "米") - td_pt.Y
                z = dabao.dwzh(Val(DataGridView1.Rows(num - 1).Cells(4).Value), "米") - td_pt.Z
                Dim pt_cp As New XYZ(x, y, z)
                Dim fmlysym As FamilySymbol = dabao.FindType(doc, type_gj, bh)
                Dim fmly_inst As FamilyInstance = doc.FamilyCreate.NewFamilyInstance(pt_cp, fmlysym, StructuralType.NonStructural)
                Dim r As Double
                ' With no angle in cell 2, DataGridView1 column 5 supplies it directly. Otherwise
                ' a quarter turn is added to cell 2. Example: cell 2 = 0 with "向前" (jwx = 3π/2)
                ' gives r = π/2 − 3π/2 = −π.
                If dgv.Rows(i).Cells(2).Value = "" Then
                    r = Val(DataGridView1.Rows(num - 1).Cells(5).Value) - jwx
                Else
                    r = Val(dgv.Rows(i).Cells(2).Value) + Math.PI / 2 - jwx
                End If
                ' Rotates about a vertical axis through the insertion point, so only the profile's
                ' heading changes.
                ElementTransformUtils.RotateElement(doc, fmly_inst.Id, _
                                                    Line.CreateBound(New XYZ(x, y, 0), New XYZ(x, y, 1)), r)
                ' Parameter names come from the name row stl. Columns with an empty name are
                ' skipped, so a data row's value there is ignored.
                For m As Integer = 5 To dgv.ColumnCount - 1
                    If dgv.Rows(stl).Cells(m).Value <> "" Then
                        fmly_inst.Parameter(dgv.Rows(stl).Cells(m).Value).SetValueString(dgv.Rows(i).Cells(m).Value)
                    End If
                Next
                ' Committing per row lets the closed-form check cancel cleanly. Closing the
                ' progress window is the user's way to abort the whole build.
                trans_LC.Commit()
                If frmsp.IsDisposed = True Then
                    trans.RollBack()
                    doc.Close(False)
                    Return Nothing
                End If
                trans_LC.Start()
                dabao.IgnoreError(trans_LC)
                ' An empty array means the instance's curves could not be chained into one closed
                ' loop.
                Dim ra As ReferenceArray = GetProfileLoop(doc, fmly_inst, Nothing)
                If ra.IsEmpty = True Then
                    trans_LC.Commit()
                    trans.RollBack()
                    MessageBox.Show("建模失败：以下轮廓不是闭合的环！" & vbCrLf & vbCrLf & type_gj & "：" & bh, "提示")
                    doc.Close(False)
                    Return Nothing
                End If
                ra_ar.Append(ra)
                frmsp.Label1.Text = Trim(stpw.Elapsed.ToString.Split(".")(0))
                Application.DoEvents()
            End If
        Next
        ' Advances once per tab, matching the per-tab maximum set in CreateBridgeFamily's second
        ' branch.
        frmsp.ProgressBar1.Value += 1

        Dim fm_inst As Autodesk.Revit.DB.Form
        Try
            If shixk = "空心" Then
                fm_inst = doc.FamilyCreate.NewLoftForm(False, ra_ar)
            Else
                fm_inst = doc.FamilyCreate.NewLoftForm(True, ra_ar)
                ' Only the solid form has its material bound to the shared family material
                ' parameter; a void form gets no material.
                Dim para_dm As Parameter = fm_inst.Parameter(BuiltInParameter.MATERIAL_ID_PARAM)
                doc.FamilyManager.AssociateElementParameterToFamilyParameter(para_dm, fmly_para)
            End If
        Catch ex As Exception
            trans_LC.Commit()
            trans.RollBack()
            MessageBox.Show("建模失败：路线有误 或 族中前进方向、自定义轮廓方向设置有误！", "提示")
            doc.Close(False)
            Return Nothing
        End Try

        ' The loft uses the model curves made by GetProfileLoop, not the profile instances. That
        ' lets the loaded profile families found here be deleted without losing the form.
        Dim lj_arr() As String = dabao.GatherFamilyArray(doc, "常规模型")
        For Each ss As String In lj_arr
            doc.Delete(dabao.FindFamily(doc, ss).Id)
        Next
        ' Each tab calls this with the same type name. A failure, such as the name already
        ' existing after the first tab, is ignored.
        Try
            doc.FamilyManager.NewType(as_type)
        Catch ex As Exception

        End Try
        trans_LC.Commit()
        trans_LC = Nothing
        Return doc
    End Function
    ''' <summary>
    ''' Shows a modeless progress form whose closing cancels the build. It creates one shared
    ''' material parameter, runs a builder per tab, then saves and loads the result and merges the
    ''' transaction group.
    ''' </summary>
    Private Sub CreateBridgeFamily()

        Dim frmsp As New ProgressForm
        frmsp.Show(Me)
        Dim stpw As New Stopwatch
        stpw.Start()
        ' Reference point in feet. It is passed to SaveAndLoadFamily alongside pt_cp.
        Dim jwgzp_pt As XYZ = dabao.BasePoint(_revitDocument, "英尺")
        ' Template path is built from the running Revit version number.
        Dim FmlyDoc As Document = _application.NewFamilyDocument _
                                     ("C:\ProgramData\Autodesk\RVT " & _application.VersionNumber & "\Family Templates\Chinese\自适应公制常规模型.rft")
        ' Every builder's transactions live inside this group, so a rollback by any builder
        ' discards all tabs built so far.
        Dim trans_g As New TransactionGroup(FmlyDoc, "桥梁上部结构")
        trans_g.Start()

        ' Created before any builder runs, so each solid loft can bind its material to it.
        Dim trans_CZ As New Transaction(FmlyDoc, "新建材质")
        trans_CZ.Start()
        Dim cz_para As FamilyParameter = FmlyDoc.FamilyManager.AddParameter _
            ("材质", BuiltInParameterGroup.PG_MATERIALS, ParameterType.Material, True)
        trans_CZ.Commit()
        trans_CZ = Nothing
        Dim dgv As DataGridView
        Dim pt_cp As XYZ
        Dim laiyuan As String

        Dim jwx As Double
        ' Angle subtracted from every profile rotation. If ComboBox4 matches none of the cases,
        ' jwx stays 0, the same as "向右".
        Select Case ComboBox4.Text
            Case "向前"
                jwx = Math.PI * 3 / 2
            Case "向后"
                jwx = Math.PI / 2
            Case "向左"
                jwx = Math.PI
            Case "向右"
                jwx = 0
        End Select
        ' Tabs whose name starts with "横隔板" go to BuildDiaphragm; all others go to the road or
        ' loft builder. Each call returns the document the next call continues with.
        If RadioButton1.Checked = True Then
            dgv = TabControl1.TabPages(0).Controls(0)
            Dim x, y, z As Double
            x = dabao.dwzh(Val(DataGridView1.Rows(Val(dgv.Rows(0).Cells(0).Value) - 1).Cells(2).Value), "米")
            y = dabao.dwzh(Val(DataGridView1.Rows(Val(dgv.Rows(0).Cells(0).Value) - 1).Cells(3).Value), "米")
            z = dabao.dwzh(Val(DataGridView1.Rows(Val(dgv.Rows(0).Cells(0).Value) - 1).Cells(4).Value), "米")
            pt_cp = New XYZ(x, y, z)
            laiyuan = dgv.Rows(0).Cells(1).Value & " - " & dgv.Rows(dgv.RowCount - 1).Cells(1).Value
            ' In this mode the bar counts rows across all tabs, presumably advanced per row by the
            ' builders it calls.
            frmsp.ProgressBar1.Maximum = dgv.RowCount * TabControl1.TabPages.Count
            frmsp.ProgressBar1.Value = 0
            For i As Integer = 0 To TabControl1.TabPages.Count - 1
                Dim DGV_1 As DataGridView = TabControl1.TabPages(i).Controls(0)
                Dim t As String = TabControl1.TabPages(i).Text
                If t.StartsWith("横隔板") Then
                    Dim g_type As String = TextBox3.Text & " " & t
                    FmlyDoc = BuildDiaphragm(g_type, FmlyDoc, cz_para, DGV_1, jwx, pt_cp, frmsp, trans_g, stpw)
                Else
                    FmlyDoc = BuildRoadFamily(FmlyDoc, cz_para, DGV_1, t, trans_g, frmsp, stpw, jwx, pt_cp, TextBox3.Text)
                End If
                ' A builder that failed has closed the document, and the next one would work on nothing.
                If FmlyDoc Is Nothing Then Exit For
            Next
        Else
            ' Row 1 rather than row 0 gives the reference point and the start of the source label.
            ' This matches BuildLoftFamily treating a zero-numbered first row as parameter names.
            Dim DGV_1 As DataGridView = TabControl1.TabPages(0).Controls(0)
            Dim x, y, z As Double
            x = dabao.dwzh(Val(DataGridView1.Rows(Val(DGV_1.Rows(1).Cells(0).Value) - 1).Cells(2).Value), "米")
            y = dabao.dwzh(Val(DataGridView1.Rows(Val(DGV_1.Rows(1).Cells(0).Value) - 1).Cells(3).Value), "米")
            z = dabao.dwzh(Val(DataGridView1.Rows(Val(DGV_1.Rows(1).Cells(0).Value) - 1).Cells(4).Value), "米")
            pt_cp = New XYZ(x, y, z)
            ' Label such as "A - B", built from cell 1 of the first point row and the last row.
            laiyuan = DGV_1.Rows(1).Cells(1).Value & " - " & DGV_1.Rows(DGV_1.RowCount - 1).Cells(1).Value
            frmsp.ProgressBar1.Maximum = TabControl1.TabPages.Count
            frmsp.ProgressBar1.Value = 0
            For i As Integer = 0 To TabControl1.TabPages.Count - 1
                Dim dgv1 As DataGridView = TabControl1.TabPages(i).Controls(0)
                Dim t As String = TabControl1.TabPages(i).Text
                If t.StartsWith("横隔板") Then
                    Dim g_type As String = TextBox3.Text & " " & t
                    FmlyDoc = BuildDiaphragm(g_type, FmlyDoc, cz_para, dgv1, jwx, pt_cp, frmsp, trans_g, stpw)
                Else
                    FmlyDoc = BuildLoftFamily(FmlyDoc, cz_para, dgv1, t, trans_g, frmsp, stpw, jwx, pt_cp, TextBox3.Text)
                End If
                If FmlyDoc Is Nothing Then Exit For
            Next
        End If
        ' On Nothing, the failing builder has already rolled back the group and closed the
        ' document, so only the progress form is left to close.
        If Not FmlyDoc Is Nothing Then
            SaveAndLoadFamily(FmlyDoc, pt_cp, jwgzp_pt, TextBox3.Text, laiyuan)
        Else
            frmsp.Close()
            Exit Sub
        End If
        trans_g.Assimilate()
        trans_g = Nothing
        frmsp.Close()
    End Sub


    ''' <summary>
    ''' Returns references to model curves that trace one closed loop of the instance's curves, or
    ''' an empty array when they do not close. pl receives the loop's plane on success.
    ''' </summary>
    Private Function GetProfileLoop(ByVal doc As Document, ByVal fmlyinst As FamilyInstance, Optional ByRef pl As Plane = Nothing) As ReferenceArray
        Dim ref_arr As New ReferenceArray
        Dim cur_arr As New CurveArray
        Dim LNAr As New ArrayList
        Dim nop As New Options
        nop.DetailLevel = ViewDetailLevel.Medium
        ' Original geometry is in the family's own coordinates, so each curve is moved by the
        ' instance transform below.
        Dim Ge_en As GeometryElement = fmlyinst.GetOriginalGeometry(nop)
        Dim lc_cur As Curve

        For Each gm_obj As GeometryObject In Ge_en
            Dim c As Curve = TryCast(gm_obj, Curve)
            If Not c Is Nothing Then
                lc_cur = c.CreateTransformed(fmlyinst.GetTransform())
                cur_arr.Append(lc_cur)
                LNAr.Add(lc_cur)
            End If
        Next

        ' Chaining starts from the first curve. An unbound first curve, such as a full circle,
        ' skips the closure check and is accepted as is.
        Dim lc As Curve = LNAr.Item(0)
        If lc.IsBound Then
            LNAr.RemoveAt(0)
            Dim pt_start As XYZ = lc.GetEndPoint(0)  '起始
            Dim pt_end As XYZ = lc.GetEndPoint(1)

            While LNAr.Count <> 0
                For i As Integer = 0 To LNAr.Count - 1
                    Dim cu As Curve = LNAr.Item(i)
                    Dim cu_ptStart As XYZ = cu.GetEndPoint(0)
                    Dim cu_ptEnd As XYZ = cu.GetEndPoint(1)
                    ' Each pass looks for a curve touching the open end within 0.001 internal
                    ' units on every axis, in either direction, then advances the open end to that
                    ' curve's far end.
                    If Math.Abs(pt_end.X - cu_ptStart.X) < 0.001 And Math.Abs(pt_end.Y - cu_ptStart.Y) < 0.001 And Math.Abs(pt_end.Z - cu_ptStart.Z) < 0.001 Then

                        pt_end = cu_ptEnd
                        LNAr.Remove(cu)
                        Exit For
                    ElseIf Math.Abs(pt_end.X - cu_ptEnd.X) < 0.001 And Math.Abs(pt_end.Y - cu_ptEnd.Y) < 0.001 And Math.Abs(pt_end.Z - cu_ptEnd.Z) < 0.001 Then

                        pt_end = cu_ptStart
                        LNAr.Remove(cu)
                        Exit For
                    Else
                        ' Reaching the last candidate without a match means the chain is broken,
                        ' so the empty array is returned.
                        If i = LNAr.Count - 1 Then Return ref_arr '无法建立闭合曲线，退出方法
                    End If

                Next

            End While
            ' After all curves are chained, the open end must return to the start point within the
            ' same tolerance.
            If Not (Math.Abs(pt_end.X - pt_start.X) < 0.001 And Math.Abs(pt_end.Y - pt_start.Y) < 0.001 And Math.Abs(pt_end.Z - pt_start.Z) < 0.001) Then
                Return ref_arr
            End If
        End If

        ' The plane is fitted to the collected curves, and model curves are created on it in their
        ' original order, not the chained order.
        Dim loop_pl As Plane = _application.Create.NewPlane(cur_arr)

        Dim sp As SketchPlane = SketchPlane.Create(doc, loop_pl)

        For Each line As Curve In cur_arr
            Dim v As ModelCurve = doc.FamilyCreate.NewModelCurve(line, sp)
            ref_arr.Append(v.GeometryCurve.Reference)
        Next
        pl = loop_pl
        Return ref_arr
    End Function
    ''' <summary>
    ''' Adds one profile entry to ListBox2 from the combo boxes. In RadioButton1 mode it enforces
    ''' that solid entries come before hollow ones.
    ''' </summary>
    Private Sub AddProfileEntry(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        If RadioButton1.Checked = True Then
            ' A hollow entry needs at least one entry already in the list.
            If ListBox2.Items.Count = 0 And CheckBox1.Checked = True Then '桥面横向添加空心轮廓
                MessageBox.Show("应先添加实心轮廓！", "")
                Exit Sub
            End If
            ' A solid entry is refused once any hollow entry (prefix "空") exists, so solids always
            ' precede hollows.
            If CheckBox1.Checked = False Then
                For i As Integer = 0 To ListBox2.Items.Count - 1
                    If ListBox2.Items(i).ToString.StartsWith("空") Then
                        MessageBox.Show("应先添加实心轮廓,再添加空心轮廓！", "")
                        Exit Sub
                    End If
                Next

            End If
        End If

        Dim t As String = ""
        If CheckBox1.Checked = True Then '横断面
            t = "空"
        End If
        If RadioButton1.Checked = True Or RadioButton3.Checked = True Then '横断面
            ListBox2.Items.Add(t & "[" & ComboBox1.Text & "][" & ComboBox2.Text & "]")
        Else
            ' Start and end are the text before ":" in each box. Example: "10:x" and "25:y"
            ' produce "10,25:[a][b]".
            Dim q As String = TextBox1.Text.Split(":")(0)
            Dim z As String = TextBox2.Text.Split(":")(0)
            If q = "" Or z = "" Then
                MessageBox.Show("无起终点数据！", "提示")
                Exit Sub
            End If
            If Val(z) < Val(q) Then
                MessageBox.Show("终点小于起点！", "提示")
                Exit Sub
            End If
            ListBox2.Items.Add(q & "," & z & ":[" & ComboBox1.Text & "][" & ComboBox2.Text & "]")
        End If
        ' After the first entry the mode radio buttons are locked, so all entries share one
        ' format.
        RadioButton1.Enabled = False
        RadioButton2.Enabled = False
    End Sub
    Private Sub ClearProfileEntries(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 清空ToolStripMenuItem.Click

        ListBox2.Items.Clear()

    End Sub

    Private Sub RemoveSelectedEntry(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles 删除ToolStripMenuItem.Click
        If ListBox2.SelectedIndex > -1 Then
            ListBox2.Items.RemoveAt(ListBox2.SelectedIndex)
        End If
        ' Cleared even when nothing was removed, so the next delete requires a fresh selection.
        ListBox2.SelectedIndex = -1
    End Sub
End Class
