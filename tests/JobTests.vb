Imports RevitStandIn

''' <summary>
''' One test a job, each worked from its start as a user would.
''' </summary>
Public Class JobTests

    <Theory>
    <InlineData("RoadCommand", "道路")>
    <InlineData("BridgeCommand", "桥梁")>
    <InlineData("TunnelCommand", "隧道")>
    Public Sub CommandOpensTheSuperstructureWindow(ByVal command As String, ByVal category As String)
        RunCommand(Of FmBrigeSuper)(command,
            Sub(window)
                Assert.Equal(category & "上部结构", window.Text)
                Assert.Equal({"箱梁", "箱室", "横隔板", "开口"}, window.ComboBox1.Items.Cast(Of String)())
                Assert.Equal({"标准"}, window.ComboBox2.Items.Cast(Of String)())
                Assert.Equal("混凝土，现场浇注灰色", window.ComboBox3.Text)
                Assert.Equal("向前", window.ComboBox4.Text)
            End Sub)
    End Sub

    Private Shared ReadOnly Route As String() = {"1 K0+000 100 200 10 0", "2 K0+010 110 200 10 0", "3 K0+020 120 200 10 0", "4 K0+030 130 200 10 0"}

    <Fact>
    Public Sub RouteMenuFollowsTheSelection()
        Using window = Open("桥梁")
            TypeRoute(window, Route)
            Dim menu = window.ContextMenuStrip1
            SelectRows(window)
            menu.Show(window.DataGridView1, Point.Empty)
            Assert.Equal({False, False, False, False}, {menu.Items(0).Enabled, menu.Items(1).Enabled, menu.Items(2).Enabled, window.Button2.Enabled})
            SelectRows(window, 1, 2)
            menu.Show(window.DataGridView1, Point.Empty)
            Assert.Equal({True, False, False, False}, {menu.Items(0).Enabled, menu.Items(1).Enabled, menu.Items(2).Enabled, window.Button2.Enabled})
            SelectRows(window, 2)
            menu.Show(window.DataGridView1, Point.Empty)
            Assert.Equal({True, True, True, True, True}, {menu.Items(0).Enabled, menu.Items(1).Enabled, menu.Items(2).Enabled, window.Button2.Enabled, window.Button3.Enabled})
            SelectRows(window, 0, 2)
            menu.Show(window.DataGridView1, Point.Empty)
            Assert.Equal({False, False, False, False}, {menu.Items(0).Enabled, menu.Items(1).Enabled, menu.Items(2).Enabled, window.Button3.Enabled})
            SelectRows(window, 3, 1, 2)
            menu.Show(window.DataGridView1, Point.Empty)
            window.起终点ToolStripMenuItem.PerformClick()
            Assert.Equal("2:K0+010,110,200,10", window.TextBox1.Text)
            Assert.Equal("4:K0+030,130,200,10", window.TextBox2.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ProfileListTakesEntriesInOrder()
        Using window = Open("桥梁")
            AddProfile(window, "箱室", True)
            AddProfile(window, "箱梁", False)
            AddProfile(window, "箱室", True)
            AddProfile(window, "箱梁", False)
            Assert.Equal({"应先添加实心轮廓！", "应先添加实心轮廓,再添加空心轮廓！"}, Messages)
            Assert.Equal({"[箱梁][标准]", "空[箱室][标准]"}, window.ListBox2.Items.Cast(Of String)())
            Assert.False(window.RadioButton2.Enabled)
            window.ListBox2.SelectedIndex = 0
            window.删除ToolStripMenuItem.PerformClick()
            Assert.Equal({"空[箱室][标准]"}, window.ListBox2.Items.Cast(Of String)())
            window.清空ToolStripMenuItem.PerformClick()
            Assert.Empty(window.ListBox2.Items)
        End Using
        Using window = Open("桥梁")
            TypeRoute(window, Route)
            window.RadioButton2.Checked = True
            AddProfile(window, "箱梁", False)
            PickRange(window, 2, 3)
            window.TextBox2.Text = "1:K0+000"
            AddProfile(window, "箱梁", False)
            PickRange(window, 0, 2)
            AddProfile(window, "箱梁", False)
            Assert.Equal({"无起终点数据！", "终点小于起点！"}, Messages)
            Assert.Equal({"1,3:[箱梁][标准]"}, window.ListBox2.Items.Cast(Of String)())
        End Using
    End Sub

    <Fact>
    Public Sub RouteModeRelaysOutTheWindow()
        Using window = Open("隧道")
            window.CheckBox2.Checked = True
            window.RadioButton2.Checked = True
            Assert.Equal("+ 起终点和轮廓", window.Button4.Text)
            Assert.Equal(New Point(window.Label8.Left, window.Button5.Top), window.CheckBox1.Location)
            Assert.False(window.CheckBox2.Visible Or window.CheckBox2.Checked Or window.Label12.Visible)
            window.RadioButton1.Checked = True
            Assert.Equal("+ 轮廓", window.Button4.Text)
            Assert.Equal(New Point(window.Label5.Left, window.Button4.Top), window.CheckBox1.Location)
            Assert.True(window.CheckBox2.Visible And window.Label13.Visible)
        End Using
        Using window = Open("桥梁")
            window.RadioButton2.Checked = True
            Assert.True(window.CheckBox2.Visible)
        End Using
    End Sub

    ''' <summary>Types the route, takes rows first to last, adds the profiles (空 for a void) and names the model.</summary>
    Friend Shared Function Prepare(ByVal category As String, ByVal first As Integer, ByVal last As Integer, ByVal ParamArray profiles As String()) As FmBrigeSuper
        Dim window = Open(category)
        TypeRoute(window, Route)
        PickRange(window, first, last)
        For Each profile In profiles
            AddProfile(window, profile.TrimStart("空"c), profile.StartsWith("空"))
        Next
        window.TextBox3.Text = If(category = "道路", "路1", "桥1")
        window.TextBox4.Text = "上部结构"
        window.ComboBox3.SelectedItem = "混凝土 - 预制"
        Return window
    End Function

    <Fact>
    Public Sub ParameterTablesHoldTheProfilesDefaults()
        Using window = Prepare("桥梁", 0, 2, "箱梁", "空箱室")
            Dim before = SampleProject.Describe(Project)
            window.Button5.PerformClick()
            Assert.Equal({"[箱梁][标准]", "空[箱室][标准]"}, TabTexts(window))
            Assert.Equal({"序号", "桩号", "自定义轮廓方向(左)", "宽度", "高度"}, Table(window, 0).Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText))
            Assert.Equal({"3 K0+020  4000 1200"}, Rows(Table(window, 1)).Skip(2))
            Assert.True(window.RadioButton3.Checked And window.Button6.Enabled And Not window.TextBox3.Enabled)
            PickRange(window, 1, 1)
            window.TextBox7.Text = "500"
            AddProfile(window, "横隔板", False)
            window.Button5.PerformClick()
            Assert.Equal("横隔板1", TabTexts(window)(2))
            Assert.Equal({"序号 桩号 实心/空心 轮廓族名称 轮廓族类型 厚度 宽度 高度", "2 K0+010 实心 横隔板 标准 500 10000 1500"}, Rows(Table(window, 2)))
            Assert.Equal(before, SampleProject.Describe(Project))
        End Using
        Using window = Prepare("道路", 0, 1)
            window.RadioButton2.Checked = True
            AddProfile(window, "箱梁", False)
            PickRange(window, 2, 2)
            AddProfile(window, "箱室", False)
            window.Button5.PerformClick()
            Assert.Equal({"形体1"}, TabTexts(window))
            Assert.Equal({"序号 桩号 自定义轮廓方向(左) 轮廓族名称 轮廓族类型 宽度 高度", "1 K0+000  箱梁 标准 12000 2000", "2 K0+010  箱梁 标准 12000 2000", "      ",
                          "序号 桩号 自定义轮廓方向(左) 轮廓族名称 轮廓族类型 宽度 高度", "3 K0+020  箱室 标准 4000 1200"}, Rows(Table(window, 0)))
        End Using
    End Sub

    Private Shared Function Rows(ByVal table As DataGridView) As IEnumerable(Of String)
        Return table.Rows.Cast(Of DataGridViewRow)().Select(Function(r) String.Join(" ", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) c.Value)))
    End Function

    <Fact>
    Public Sub ParameterTablesRefuseBadInput()
        Using window = Open("道路")
            SampleProject.AddProfileFamily(Project, "路1_箱梁_标准", Autodesk.Revit.DB.BuiltInParameterGroup.PG_GEOMETRY, 1, 1)
            TypeRoute(window, Route)
            window.Button5.PerformClick()
            PickRange(window, 1, 1)
            window.TextBox2.Text = "1:K0+000"
            window.Button5.PerformClick()
            PickRange(window, 0, 1)
            window.Button5.PerformClick()
            AddProfile(window, "箱梁", False)
            For Each name In {"", "箱梁", "路|1", "路1"}
                window.TextBox3.Text = name
                window.Button5.PerformClick()
            Next
            Assert.Equal({"无起终点数据！", "终点小于起点！", "无轮廓数据！", "名称不能为空！", "项目中已含有名为 箱梁 的常规模型族！",
                          "命名不能包含下列字符：" & vbCrLf & "\ : ; / { } [ ] | < > * ? ` ~ """, "项目中已含有名为 路1_箱梁_标准 的常规模型族！"}, Messages)
            Assert.Equal(0, window.TabControl1.TabCount)
        End Using
        ' A road's range group makes one family, named after its tab.
        Using window = Prepare("道路", 0, 1)
            SampleProject.AddProfileFamily(Project, "路1_形体1", Autodesk.Revit.DB.BuiltInParameterGroup.PG_GEOMETRY, 1, 1)
            window.RadioButton2.Checked = True
            AddProfile(window, "箱梁", False)
            window.Button5.PerformClick()
            Assert.Equal({"项目中已含有名为 路1_形体1 的常规模型族！"}, Messages)
        End Using
    End Sub

    <Fact>
    Public Sub RoadBuildsAFamilyForEachProfile()
        Using window = Prepare("道路", 0, 2, "箱梁", "空箱室")
            window.Button5.PerformClick()
            PickRange(window, 1, 3)
            AddProfile(window, "横隔板", False)
            window.Button5.PerformClick()
            window.Button6.PerformClick()
            Dim model = SampleProject.Describe(Project)
            Assert.Contains(String.Join(Environment.NewLine, "family 路1_箱梁_标准 (常规模型) types: 路1_箱梁_标准", "  loft solid, material parameter: 材质",
                                        "    profile (0, -19.685, 0) (0, 19.685, 0) (0, 19.685, -6.562) (0, -19.685, -6.562)"), model)
            Assert.Contains("family 路1_箱室_标准 (常规模型) types: 路1_箱室_标准" & Environment.NewLine & "  loft void", model)
            For Each name In {"路1_箱梁_标准", "路1_箱室_标准", "路1_横隔板_标准"}
                Assert.Contains("instance " & name & " : " & name & " at (318.084, 636.168, 31.808), material: 混凝土 - 预制, type comments: 上部结构, comments: K0+000 - K0+020", model)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub BridgeBuildsOneFamilyWithLoftsAndDiaphragms()
        Using window = Prepare("桥梁", 0, 2, "箱梁", "空箱室")
            window.Button5.PerformClick()
            PickRange(window, 1, 1)
            window.TextBox7.Text = "500"
            AddProfile(window, "横隔板", False)
            window.Button5.PerformClick()
            ' With no material chosen the instance keeps the family's own.
            window.ComboBox3.SelectedIndex = -1
            window.Button6.PerformClick()
            ' Each loft profile's top edge is centred on its route point, less the first one.
            Assert.EndsWith("family 桥1 (常规模型) types: 桥1, 桥1 横隔板1
  loft solid, material parameter: 材质
    profile (0, -19.685, 0) (0, 19.685, 0) (0, 19.685, -6.562) (0, -19.685, -6.562)
    profile (32.808, -19.685, 0) (32.808, 19.685, 0) (32.808, 19.685, -6.562) (32.808, -19.685, -6.562)
    profile (65.617, -19.685, 0) (65.617, 19.685, 0) (65.617, 19.685, -6.562) (65.617, -19.685, -6.562)
  loft void, material parameter: none
    profile (0, -6.562, 0) (0, 6.562, 0) (0, 6.562, -3.937) (0, -6.562, -3.937)
    profile (32.808, -6.562, 0) (32.808, 6.562, 0) (32.808, 6.562, -3.937) (32.808, -6.562, -3.937)
    profile (65.617, -6.562, 0) (65.617, 6.562, 0) (65.617, 6.562, -3.937) (65.617, -6.562, -3.937)
  extrusion solid, material parameter: 材质
    profile (32.808, -16.404, 0) (32.808, 16.404, 0) (32.808, 16.404, -4.921) (32.808, -16.404, -4.921)
    profile (31.168, -16.404, 0) (31.168, 16.404, 0) (31.168, 16.404, -4.921) (31.168, -16.404, -4.921)
instance 桥1 : 桥1 at (318.084, 636.168, 31.808), material: , type comments: 上部结构, comments: K0+000 - K0+020
", SampleProject.Describe(Project))
            Assert.Empty(Messages)
        End Using
    End Sub

    <Fact>
    Public Sub FailedBuildsLeaveTheProjectAsItWas()
        ' The second road family's profile is open, so the first family goes out again too.
        Using window = Prepare("道路", 0, 2, "箱梁", "开口")
            Dim before = SampleProject.Describe(Project)
            window.Button5.PerformClick()
            window.Button6.PerformClick()
            Assert.Equal({"建模失败：以下轮廓不是闭合的环！" & vbCrLf & vbCrLf & "开口：标准"}, Messages)
            Assert.Equal(before, SampleProject.Describe(Project))
        End Using
        ' One station gives one profile, and a loft needs two.
        Using window = Prepare("桥梁", 1, 1, "箱梁", "空箱室")
            Dim before = SampleProject.Describe(Project)
            window.Button5.PerformClick()
            window.Button6.PerformClick()
            Assert.Equal({"建模失败：路线有误 或 族中前进方向、自定义轮廓方向设置有误！"}, Messages)
            Assert.Equal(before, SampleProject.Describe(Project))
        End Using
        ' So in route mode, and the blocks after the failed one aren't built.
        Using window = Prepare("桥梁", 1, 1)
            Dim before = SampleProject.Describe(Project)
            window.RadioButton2.Checked = True
            AddProfile(window, "箱梁", False)
            window.Button5.PerformClick()
            PickRange(window, 0, 2)
            AddProfile(window, "箱梁", False)
            window.Button5.PerformClick()
            window.Button6.PerformClick()
            Assert.Equal({"建模失败：路线有误 或 族中前进方向、自定义轮廓方向设置有误！"}, Messages)
            Assert.Equal(before, SampleProject.Describe(Project))
        End Using
        ' Closing the progress window cancels.
        Using window = Prepare("桥梁", 0, 2, "箱梁")
            Dim before = SampleProject.Describe(Project)
            window.Button5.PerformClick()
            Dim closer As New ProgressCloser
            Application.AddMessageFilter(closer)
            window.Button6.PerformClick()
            Application.RemoveMessageFilter(closer)
            Assert.Empty(Messages)
            Assert.Equal(before, SampleProject.Describe(Project))
        End Using
    End Sub

    ''' <summary>Closes the progress window at the first message that the build lets through.</summary>
    Private Class ProgressCloser
        Implements IMessageFilter

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            Application.OpenForms.OfType(Of ProgressForm)().FirstOrDefault()?.Close()
            Return False
        End Function
    End Class

    <Fact>
    Public Sub DataEntryWindowStartsWithTheProjectsLists()
        RunCommand(Of DataEntryForm)("DataEntryCommand",
            Sub(window)
                Assert.Equal({0, 0, 2, 2, 0}, {window.ComboBox1.SelectedIndex, window.ComboBox2.SelectedIndex, window.ComboBox3.SelectedIndex,
                                               window.ComboBox4.SelectedIndex, window.ComboBox14.SelectedIndex})
                Assert.Equal("基线", window.ComboBox7.Text)
                Assert.Equal({"混凝土矩形梁"}, window.ComboBox5.Items.Cast(Of String)())
                Assert.Equal({"箱梁", "箱室", "横隔板", "开口"}, window.ComboBox10.Items.Cast(Of String)())
                Assert.True(window.GroupBox5.Enabled And window.GroupBox7.Enabled)
                Assert.Equal({"混凝土，现场浇注灰色", "混凝土 - 预制"}, window.ComboBox15.Items.Cast(Of String)())
                Assert.Equal("混凝土，现场浇注灰色", window.ComboBox15.Text)
                Assert.Equal({"桩号", "x", "y", "z"}, window.DataGridView1.Columns.Cast(Of DataGridViewColumn)().Select(Function(c) c.HeaderText))
                ' The dongle finds no registration, so Timer1 stays off and Button9 comes on.
                Assert.False(window.Timer1.Enabled)
                Assert.True(window.Button9.Enabled)
            End Sub)
    End Sub
End Class
