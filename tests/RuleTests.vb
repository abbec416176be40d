Imports System.Reflection
Imports Autodesk.Revit.DB
Imports RevitStandIn

''' <summary>
''' The rules that the jobs rest on.
''' </summary>
Public Class RuleTests

    ''' <summary>Places a profile family of these lines in a new family and takes its loop.</summary>
    Private Shared Function LoopOf(ByVal window As FmBrigeSuper, ByVal name As String, ByVal ParamArray coordinates As String()) As ReferenceArray
        ' Each group of four strings gives one line's two end points as x, y, x, y, so sixteen
        ' strings make four lines.
        Dim family = SampleProject.AddProfileFamily(Project, name, BuiltInParameterGroup.PG_GEOMETRY, 1000, 1000, coordinates)
        Dim familyDoc = Project.Application.NewFamilyDocument("")
        Project.EditFamily(family).LoadFamily(familyDoc)
        ' The transaction is opened so the instance can be placed in the new family document.
        Call New Transaction(familyDoc, name).Start()
        Dim instance = familyDoc.FamilyCreate.NewFamilyInstance(XYZ.Zero, dabao.FindType(familyDoc, name, "标准"), Autodesk.Revit.DB.Structure.StructuralType.NonStructural)
        ' GetProfileLoop is non-public, so it is reached by reflection; its third argument is
        ' passed as Nothing.
        Return GetType(FmBrigeSuper).GetMethod("GetProfileLoop", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(window, {familyDoc, instance, Nothing})
    End Function

    <Fact>
    Public Sub ProfileLoopMustChainBackToItsStart()
        Using window = Open("桥梁")
            ' Each line starts where the one before it ends, and the last returns to (0, 0), so
            ' all four lines form the loop.
            Assert.Equal(4, LoopOf(window, "顺接", "0", "0", "1000", "0", "1000", "0", "1000", "1000", "1000", "1000", "0", "1000", "0", "1000", "0", "0").Count)
            ' The second and third lines run end to start, so the chaining has to accept lines in
            ' either direction.
            Assert.Equal(4, LoopOf(window, "反接", "0", "0", "1000", "0", "1000", "1000", "1000", "0", "1000", "1000", "0", "1000", "0", "1000", "0", "0").Count)
            ' A gap from (1000, 0) to (2000, 0) breaks the chain, so no loop is returned.
            Assert.True(LoopOf(window, "断开", "0", "0", "1000", "0", "2000", "0", "2000", "1000", "2000", "1000", "0", "0").IsEmpty)
            ' The two lines stop at (1000, 1000) and never come back to (0, 0), which also gives
            ' an empty loop.
            Assert.True(LoopOf(window, "不回", "0", "0", "1000", "0", "1000", "0", "1000", "1000").IsEmpty)
        End Using
    End Sub

    <Fact>
    Public Sub DabaoNamesUnitsAndLookups()
        ' The doubled quote puts one quote character into the set, so it is checked like the
        ' others.
        For Each c In "\:;/{}[]|<>*?`~"""
            Assert.True(dabao.HasInvalidFileNameChar("桥" & c & "1"))
        Next
        Assert.False(dabao.HasInvalidFileNameChar("桥_1 (左幅).2"))
        ' The third argument is the number of decimal places compared: 10 with 米 gives 32.808, and
        ' 500 with 毫米 gives 1.64.
        Assert.Equal(32.808, dabao.dwzh(10, "米"), 3)
        Assert.Equal(1.64, dabao.dwzh(500, "毫米"), 3)
        Dim sample = SampleProject.Open()
        ' The sample project has none of these names, so each lookup returns Nothing instead of
        ' throwing.
        Assert.Null(dabao.FindFamily(sample, "桥1"))
        Assert.Null(dabao.FindType(sample, "箱梁", "加宽"))
        Assert.Null(dabao.GatherFamilyArray(sample, "结构柱"))
        Assert.Null(dabao.GatherFamilyArray(sample, FamilyPlacementType.Adaptive))
    End Sub

    <Fact>
    Public Sub ProfilesTurnByTheRouteOrTheTypedAngleLessTheDirection()
        Using window = JobTests.Prepare("桥梁", 0, 1, "箱梁")
            window.ComboBox4.SelectedItem = "向左"
            window.Button5.PerformClick()
            Table(window, 0).Rows(0).Cells(2).Value = "0"
            window.Button6.PerformClick()
            ' Typed 0 turns π/2 - π; the blank row takes the route's 0 - π.
            Dim model = SampleProject.Describe(Project)
            Assert.Contains("profile (0, 19.685, 0) (0, -19.685, 0) (0, -19.685, -6.562) (0, 19.685, -6.562)", model)
            Assert.Contains("profile (52.493, 0, 0) (13.123, 0, 0) (13.123, 0, -6.562) (52.493, 0, -6.562)", model)
        End Using
    End Sub
End Class
