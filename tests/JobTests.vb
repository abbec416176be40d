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
End Class
