' A Revit form that builds one adaptive family per tab page and places each in the open project.
' For each tab it creates a family from the Chinese adaptive generic-model template, adds a "材质"
' material parameter, and loads a profile family into it. It then places profile instances at
' points looked up in DataGridView1, lofts them into a solid or void form, and names a type.
' SaveAndLoadFamily then saves the family to a temp file, loads it into the project, and places
' and tags an instance. One TransactionGroup spans the whole road build. Every failure path, and
' closing the progress form, rolls that group back.
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.ApplicationServices
Imports Autodesk.Revit.DB.Architecture
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Windows
Imports System.Runtime.InteropServices
Imports System.Threading.Thread
Imports System.ComponentModel

Partial Public Class FmBrigeSuper
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Captured once in the constructor and shared by every build method.
    ''' </summary>
    Dim _uiApplication As UIApplication
    Dim _application As Application
    Dim _revitDocument As Document

    Public Sub New(ByVal uiApplication As UIApplication, ByVal category As String)
        InitializeComponent()
        _uiApplication = uiApplication
        _application = uiApplication.Application
        ' Expects an active UI document when the form is created.
        _revitDocument = uiApplication.ActiveUIDocument.Document
        _projectCategory = category
    End Sub

    ''' <summary>
    ''' Lists the project's generic-model families and its materials, and picks a direction.
    ''' </summary>
    Private Sub FillLists(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Text = _projectCategory & "上部结构"
        dabao.WriteCombobox(ComboBox1, dabao.GatherFamilyArray(_revitDocument, "常规模型"))
        dabao.WriteCombobox(ComboBox3, New FilteredElementCollector(_revitDocument).OfClass(GetType(Material)).ToElements().Select(Function(m) m.Name).ToArray())
        ' Selects the first direction so BuildRoad's Select Case always has a value. Text matching
        ' no case leaves the angle at 0, the same as "向右".
        ComboBox4.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Fills ComboBox2 with the type names of every FamilySymbol whose family name equals
    ''' ComboBox1's text. It rescans all symbols on each selection change.
    ''' </summary>
    Private Sub ListTypes(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        Dim types = New FilteredElementCollector(_revitDocument).OfClass(GetType(FamilySymbol)).ToElements().Cast(Of FamilySymbol)()
        dabao.WriteCombobox(ComboBox2, types.Where(Function(s) s.Family.Name = ComboBox1.Text).Select(Function(s) s.Name).ToArray())
    End Sub

    Private Sub BuildModel(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        ' A project category of exactly "道路" takes the road path; any other category goes to
        ' CreateBridgeFamily.
        If _projectCategory = "道路" Then
            BuildRoad()
        Else
            CreateBridgeFamily()
        End If
    End Sub

    Private Function CreateProfileInstances(familyDoc As Document, materialParam As FamilyParameter, group As TransactionGroup, progress As ProgressForm, watch As Stopwatch, angle As Double, origin As XYZ, typeName As String, startRow As Integer) As Document

        ' Each tab holds one profile grid as its first control. Only rows startRow and startRow +
        ' 1 are placed, so each loft is built from exactly two profiles.
        For k As Integer = 0 To TabControl1.TabPages.Count - 1
            Dim dgv As DataGridView = TabControl1.TabPages.Item(k).Controls(0)
            Dim name As String = TabControl1.TabPages.Item(k).Text
            ' Tab text encodes the form kind, profile family and type. For example, "空[A]B" gives
            ' category "A", profile "B" and opentype "空", while "[A]B" gives opentype "". Text
            ' without "]" makes the index (1) throw.
            Dim category As String = name.Split("]")(0).Replace("空[", "").Replace("[", "")
            Dim profile As String = name.Split("]")(1).Replace("]", "").Replace("[", "")
            Dim opentype As String = name.Split("[")(0)
            '载入族
            Dim f As Family = dabao.FindFamily(_revitDocument, category)
            ' The project's profile family is opened for editing, loaded into the new family
            ' document, and closed unsaved. This leaves the project's copy untouched.
            Dim fDoc As Document = _revitDocument.EditFamily(f)
            fDoc.LoadFamily(familyDoc)
            fDoc.Close(False)
            Dim t As New Transaction(familyDoc, "插入轮廓")
            t.Start()
            dabao.IgnoreError(t)
            Dim s As FamilySymbol = dabao.FindType(familyDoc, category, profile)
            Dim refArrArr As New ReferenceArrayArray
            For m As Integer = startRow To startRow + 1
                ' Column 0 holds a 1-based row number in DataGridView1, so "3" reads row index 2.
                ' Columns 2–4 of that row are X, Y and Z in 米, shifted by origin so the family is
                ' built relative to the start point.
                Dim g As Integer = Val(dgv.Rows(m).Cells(0).Value)
                Dim TPx As Double = dabao.dwzh(Val(DataGridView1.Rows(g - 1).Cells(2).Value), "米") - origin.X
                Dim TPy As Double = dabao.dwzh(Val(DataGridView1.Rows(g - 1).Cells(3).Value), "米") - origin.Y
                Dim TPz As Double = dabao.dwzh(Val(DataGridView1.Rows(g - 1).Cells(4).Value), "米") - origin.Z
                Dim Sp As XYZ = New XYZ(TPx, TPy, TPz)
                Dim fi As FamilyInstance = familyDoc.FamilyCreate.NewFamilyInstance(Sp, s, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
                Dim an As Double
                ' An empty column 2 takes the angle from DataGridView1 column 5. Otherwise the
                ' column-2 value is turned a quarter turn. For example, with "向前" (angle 3π/2), a
                ' value of 0 gives an = π/2 − 3π/2 = −π.
                If dgv.Rows(m).Cells(2).Value = "" Then
                    an = Val(DataGridView1.Rows(Val(dgv.Rows(m).Cells(0).Value) - 1).Cells(5).Value) - angle
                Else
                    an = Val(dgv.Rows(m).Cells(2).Value) + Math.PI / 2 - angle
                End If

                ' Rotates about a vertical axis through the profile's own point, so only its
                ' heading changes.
                ElementTransformUtils.RotateElement(familyDoc, fi.Id, Line.CreateBound(New XYZ(TPx, TPy, 0.0), New XYZ(TPx, TPy, 1.0)), an)
                ' Columns from index 3 onward name instance parameters by header text, and their
                ' cell strings are applied as given.
                For p As Integer = 3 To dgv.ColumnCount - 1
                    fi.Parameter(dgv.Columns(p).HeaderText).SetValueString(dgv.Rows(m).Cells(p).Value)
                Next
                ' Committed before the cancel check and the loop lookup, so the placed and rotated
                ' instance exists in the document; the transaction is then restarted.
                t.Commit()

                ' Closing the progress form disposes it. This cancels the whole build: the group
                ' is undone, the family is discarded, and Nothing tells the caller to stop.
                If progress.IsDisposed Then
                    group.RollBack()
                    familyDoc.Close(False)
                    Return Nothing
                End If
                t.Start()
                dabao.IgnoreError(t)
                Dim reffer = GetProfileLoop(familyDoc, fi, Nothing)
                ' An empty loop result is treated as a non-closed profile and aborts everything,
                ' naming the failing category and profile.
                If reffer.IsEmpty Then
                    t.Commit()
                    group.RollBack()
                    MessageBox.Show("建模失败：以下轮廓不是闭合的环！" & vbCrLf & vbCrLf & category & "：" & profile, "提示")
                    familyDoc.Close(False)
                    Return Nothing
                End If
                refArrArr.Append(reffer)
                ' Shows elapsed time without fractions; "00:01:23.4567" becomes "00:01:23".
                ' DoEvents repaints and lets a close of the progress form register.
                progress.Label1.Text = Trim(watch.Elapsed.ToString.Split(".")(0))
                System.Windows.Forms.Application.DoEvents()
            Next
            Try
                Dim ff As Form
                ' "空" tabs make a void loft. Other tabs make a solid loft whose material is bound
                ' to the family's "材质" parameter.
                If opentype = "空" Then
                    ff = familyDoc.FamilyCreate.NewLoftForm(False, refArrArr)
                Else
                    ff = familyDoc.FamilyCreate.NewLoftForm(True, refArrArr)
                    Dim param As Parameter = ff.Parameter(BuiltInParameter.MATERIAL_ID_PARAM)
                    familyDoc.FamilyManager.AssociateElementParameterToFamilyParameter(param, materialParam)
                End If
            Catch ex As Exception
                t.Commit()
                group.RollBack()
                MessageBox.Show("建模失败：路线有误 或 族中前进方向、自定义轮廓方向设置有误！", "提示")
                familyDoc.Close(False)
                Return Nothing
            End Try
            ' Removes the loaded profile family once the loft exists, so the finished family
            ' carries only the form.
            familyDoc.Delete(dabao.FindFamily(familyDoc, category).Id)
            t.Commit()
        Next
        Dim t1 = New Transaction(familyDoc, "新建类型")
        t1.Start()
        ' An exception from NewType is ignored, so the document is returned even when no type was
        ' added.
        Try
            familyDoc.FamilyManager.NewType(typeName)
        Catch ex As Exception

        End Try
        t1.Commit()
        Return familyDoc
    End Function


    Private Sub BuildRoad()
        Dim jwx As Double
        ' Base point fetched in 英尺. SaveAndLoadFamily subtracts it when placing the instance.
        Dim sy As XYZ = dabao.BasePoint(_revitDocument, "英尺")
        Select Case ComboBox4.Text
            ' Direction offsets subtracted from every profile angle.
            Case "向前"
                jwx = Math.PI * (3 / 2)
            Case "向后"
                jwx = Math.PI / 2
            Case "向左"
                jwx = Math.PI
            Case "向右"
                jwx = 0
        End Select

        Dim laiyuan As String = ""
        Dim fmpgb As New ProgressForm
        fmpgb.Show(Me)
        Dim watch As New Stopwatch
        watch.Start()
        Dim tg As New TransactionGroup(_revitDocument, "道路建模")

        tg.Start()
        '插入坐标点
        If RadioButton1.Checked = True Then
            Dim dgv As DataGridView = TabControl1.TabPages.Item(0).Controls(0)
            Dim pointx = dabao.dwzh(Val(DataGridView1.Rows(Val(dgv.Rows(0).Cells(0).Value) - 1).Cells(2).Value), "米")
            Dim pointy = dabao.dwzh(Val(DataGridView1.Rows(Val(dgv.Rows(0).Cells(0).Value) - 1).Cells(3).Value), "米")
            Dim pointz = dabao.dwzh(Val(DataGridView1.Rows(Val(dgv.Rows(0).Cells(0).Value) - 1).Cells(4).Value), "米")
            Dim st2 As XYZ = New XYZ(pointx, pointy, pointz)
            ' Instance comment text in the form "first label - last label" from column 1.
            laiyuan = dgv.Rows(0).Cells(1).Value & " - " & dgv.Rows(dgv.RowCount - 1).Cells(1).Value
            ' BuildRoadFamily advances the bar once per row, so the maximum is rows × tabs. This
            ' assumes every tab has as many rows as the first.
            fmpgb.ProgressBar1.Maximum = dgv.RowCount * TabControl1.TabPages.Count
            fmpgb.ProgressBar1.Value = 0

            For c As Integer = 0 To TabControl1.TabPages.Count - 1
                ' Template path built from the running Revit version number.
                Dim familyDoc As Document = _application.NewFamilyDocument("C:\ProgramData\Autodesk\RVT " & _application.VersionNumber & "\Family Templates\Chinese\自适应公制常规模型.rft")
                Dim t As New Transaction(familyDoc, "新建材质")
                t.Start()
                ' The material parameter is created as an instance parameter in its own committed
                ' transaction before any profile is placed.
                Dim materialParam As FamilyParameter = familyDoc.FamilyManager.AddParameter("材质", BuiltInParameterGroup.PG_MATERIALS, ParameterType.Material, True)
                t.Commit()
                Dim dgv2 As DataGridView = TabControl1.TabPages.Item(c).Controls(0)
                Dim name As String = TabControl1.TabPages.Item(c).Text
                Dim category As String = name.Split("]")(0).Replace("空[", "").Replace("[", "")
                Dim profile As String = name.Split("]")(1).Replace("]", "").Replace("[", "")
                ' The type name also becomes the saved file name, and so the loaded family's name.
                Dim tname As String = TextBox3.Text & "_" & category & "_" & profile
                Dim fm = BuildRoadFamily(familyDoc, materialParam, dgv2, name, tg, fmpgb, watch, jwx, st2, tname)
                If fm IsNot Nothing Then
                    SaveAndLoadFamily(fm, st2, sy, tname, laiyuan)
                Else
                    fmpgb.Close()
                    Exit Sub
                End If
            Next
        Else
            Dim dgv As DataGridView = TabControl1.TabPages.Item(0).Controls(0)
            Dim pointx = dabao.dwzh(Val(DataGridView1.Rows(Val(dgv.Rows(1).Cells(0).Value) - 1).Cells(2).Value), "米")
            Dim pointy = dabao.dwzh(Val(DataGridView1.Rows(Val(dgv.Rows(1).Cells(0).Value) - 1).Cells(3).Value), "米")
            Dim pointz = dabao.dwzh(Val(DataGridView1.Rows(Val(dgv.Rows(1).Cells(0).Value) - 1).Cells(4).Value), "米")
            Dim st2 As XYZ = New XYZ(pointx, pointy, pointz)
            laiyuan = dgv.Rows(1).Cells(1).Value & " - " & dgv.Rows(dgv.RowCount - 1).Cells(1).Value
            ' One step per tab in this branch.
            fmpgb.ProgressBar1.Maximum = TabControl1.TabPages.Count
            fmpgb.ProgressBar1.Value = 0
            For c As Integer = 0 To TabControl1.TabPages.Count - 1
                Dim familyDoc As Document = _application.NewFamilyDocument("C:\ProgramData\Autodesk\RVT " & _application.VersionNumber & "\Family Templates\Chinese\自适应公制常规模型.rft")
                Dim t As New Transaction(familyDoc, "新建材质")
                t.Start()
                Dim materialParam As FamilyParameter = familyDoc.FamilyManager.AddParameter("材质", BuiltInParameterGroup.PG_MATERIALS, ParameterType.Material, True)
                t.Commit()
                Dim dgv2 As DataGridView = TabControl1.TabPages.Item(c).Controls(0)
                Dim name As String = TabControl1.TabPages.Item(c).Text
                ' The whole tab text is used here, without splitting it into category and profile.
                Dim tname As String = TextBox3.Text & "_" & name
                Dim fm = BuildLoftFamily(familyDoc, materialParam, dgv2, name, tg, fmpgb, watch, jwx, st2, tname)
                If fm IsNot Nothing Then
                    SaveAndLoadFamily(fm, st2, sy, tname, laiyuan)
                Else
                    fmpgb.Close()
                    Exit Sub
                End If
            Next
        End If
        ' Merges every transaction of the build into one undo entry named "道路建模".
        tg.Assimilate()
        fmpgb.Close()
    End Sub

    Private Sub SaveAndLoadFamily(familyDoc As Document, st2 As XYZ, sy As XYZ, tname As String, laiyuan As String)
        ' The family takes a round trip through a file under its type name in the temporary folder.
        ' The file is deleted once it is loaded.
        Dim rfa As String = Path.Combine(Path.GetTempPath(), tname & ".rfa")
        ' Saves and closes before loading, so the project loads the finished family.
        familyDoc.SaveAs(rfa)
        familyDoc.Close(False)
        Dim trLoad As New Transaction(_revitDocument, "载入族" & tname)
        trLoad.Start()
        _revitDocument.LoadFamily(rfa)
        File.Delete(rfa)
        trLoad.Commit()
        Dim tr As New Transaction(_revitDocument, "搭建" & tname)
        tr.Start()

        ' Family and type share the name tname: the file name sets the family name, and NewType
        ' set the type name.
        Dim n As FamilySymbol = dabao.FindType(_revitDocument, tname, tname)
        ' Family points were stored as table coordinates minus st2. Placing the instance at st2 −
        ' sy puts each point at its table coordinates minus the base point.
        Dim aimp As XYZ = New XYZ(st2.X - sy.X, st2.Y - sy.Y, st2.Z - sy.Z)
        Dim fi As FamilyInstance = _revitDocument.Create.NewFamilyInstance(aimp, n, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)

        Dim fc As FilteredElementCollector = New Autodesk.Revit.DB.FilteredElementCollector(_revitDocument).OfClass(GetType(Material))
        Dim mc As Autodesk.Revit.DB.Material = Nothing
        ' Takes the first project material whose name equals ComboBox3's text. With no match the
        ' instance's material is left as loaded.
        For Each nm As Autodesk.Revit.DB.Material In fc.ToElements()
            If nm.Name = ComboBox3.Text Then
                mc = nm
                Exit For
            End If
        Next
        If mc IsNot Nothing Then fi.Parameter("材质").Set(mc.Id)
        ' The type comment comes from TextBox4; the instance comment carries the row-label range.
        fi.Symbol.Parameter(BuiltInParameter.ALL_MODEL_TYPE_COMMENTS).Set(TextBox4.Text)
        fi.Parameter(BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS).Set(laiyuan)
        tr.Commit()
        dabao.threeD(_uiApplication)
        dabao.ZoomE(_uiApplication)
    End Sub

    Private Function BuildRoadFamily(familyDoc As Document, materialParam As FamilyParameter, dgv As DataGridView, name As String, group As TransactionGroup, progress As ProgressForm, watch As Stopwatch, angle As Double, origin As XYZ, typeName As String) As Document
        ' Same tab-text parsing as in CreateProfileInstances.
        Dim category As String = name.Split("]")(0).Replace("空[", "").Replace("[", "")
        Dim profile As String = name.Split("]")(1).Replace("]", "").Replace("[", "")
        Dim opentype As String = name.Split("[")(0)
        '载入族
        Dim f As Family = dabao.FindFamily(_revitDocument, category)
        Dim fDoc As Document = _revitDocument.EditFamily(f)
        fDoc.LoadFamily(familyDoc)
        fDoc.Close(False)
        Dim t As New Transaction(familyDoc, "插入轮廓")
        t.Start()
        dabao.IgnoreError(t)
        Dim s As FamilySymbol = dabao.FindType(familyDoc, category, profile)
        Dim refArrArr As New ReferenceArrayArray
        ' Unlike CreateProfileInstances, every grid row becomes a profile, and the loft passes
        ' through all of them in row order.
        For m As Integer = 0 To dgv.RowCount - 1
            Dim g As Integer = Val(dgv.Rows(m).Cells(0).Value)
            Dim TPx As Double = dabao.dwzh(Val(DataGridView1.Rows(g - 1).Cells(2).Value), "米") - origin.X
            Dim TPy As Double = dabao.dwzh(Val(DataGridView1.Rows(g - 1).Cells(3).Value), "米") - origin.Y
            Dim TPz As Double = dabao.dwzh(Val(DataGridView1.Rows(g - 1).Cells(4).Value), "米") - origin.Z
            Dim Sp As XYZ = New XYZ(TPx, TPy, TPz)
            Dim fi As FamilyInstance = familyDoc.FamilyCreate.NewFamilyInstance(Sp, s, Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
            Dim an As Double
            If dgv.Rows(m).Cells(2).Value = "" Then
                an = Val(DataGridView1.Rows(Val(dgv.Rows(m).Cells(0).Value) - 1).Cells(5).Value) - angle
            Else
                an = Val(dgv.Rows(m).Cells(2).Value) + Math.PI / 2 - angle
            End If

            ElementTransformUtils.RotateElement(familyDoc, fi.Id, Line.CreateBound(New XYZ(TPx, TPy, 0.0), New XYZ(TPx, TPy, 1.0)), an)
            For p As Integer = 3 To dgv.ColumnCount - 1
                fi.Parameter(dgv.Columns(p).HeaderText).SetValueString(dgv.Rows(m).Cells(p).Value)
            Next
            t.Commit()

            If progress.IsDisposed Then
                group.RollBack()
                familyDoc.Close(False)
                Return Nothing
            End If
            t.Start()
            dabao.IgnoreError(t)
            Dim reffer = GetProfileLoop(familyDoc, fi, Nothing)
            If reffer.IsEmpty Then
                t.Commit()
                group.RollBack()
                MessageBox.Show("建模失败：以下轮廓不是闭合的环！" & vbCrLf & vbCrLf & category & "：" & profile, "提示")
                familyDoc.Close(False)
                Return Nothing
            End If
            refArrArr.Append(reffer)
            ' One step per placed profile, matching the rows × tabs maximum set in BuildRoad.
            progress.ProgressBar1.Value += 1
            progress.Label1.Text = Trim(watch.Elapsed.ToString.Split(".")(0))
            System.Windows.Forms.Application.DoEvents()
        Next
        Try
            Dim ff As Form
            If opentype = "空" Then
                ff = familyDoc.FamilyCreate.NewLoftForm(False, refArrArr)
            Else
                ff = familyDoc.FamilyCreate.NewLoftForm(True, refArrArr)
                Dim param As Parameter = ff.Parameter(BuiltInParameter.MATERIAL_ID_PARAM)
                familyDoc.FamilyManager.AssociateElementParameterToFamilyParameter(param, materialParam)
            End If
        Catch ex As Exception
            t.Commit()
            group.RollBack()
            MessageBox.Show("建模失败：路线有误 或 族中前进方向、自定义轮廓方向设置有误！", "提示")
            familyDoc.Close(False)
            Return Nothing
        End Try
        ' The type is created inside the same transaction as the loft, and a failing NewType is
        ' ignored, as above.
        familyDoc.Delete(dabao.FindFamily(familyDoc, category).Id)
        Try
            familyDoc.FamilyManager.NewType(typeName)
        Catch ex As Exception

        End Try
        t.Commit()
        Return familyDoc
    End Function
End Class
