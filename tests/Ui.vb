Imports System.Reflection
Imports Autodesk.Revit.UI
Imports RevitStandIn

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Works the add-in's windows on the sample project as a user would. Message boxes are closed as
''' they come up and their texts kept in Messages.
''' </summary>
Friend Module Ui
    Public ReadOnly Messages As New List(Of String)
    Public Project As Autodesk.Revit.DB.Document
    Private WithEvents BoxCloser As New Timer With {.Interval = 10}

    Private Sub CloseBoxes(ByVal sender As Object, ByVal e As EventArgs) Handles BoxCloser.Tick
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
            box.Close()
        Next
    End Sub

    Private Sub Watch()
        Messages.Clear()
        BoxCloser.Stop()
        BoxCloser.Start()
    End Sub

    ''' <summary>Opens the superstructure window on a new sample project, as its command does.</summary>
    Public Function Open(ByVal category As String) As FmBrigeSuper
        Watch()
        Project = SampleProject.Open()
        Dim window As New FmBrigeSuper(New UIApplication(Project), category)
        window.Show()
        Return window
    End Function

    ''' <summary>Runs a command through the stand-in host; once its window shows, works it and closes it.</summary>
    Public Sub RunCommand(Of T As Form)(ByVal command As String, ByVal work As Action(Of T))
        Watch()
        Dim failure As Exception = Nothing
        Dim timer As New Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   Dim window = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   If window Is Nothing Then Return
                                   timer.Stop()
                                   Try
                                       work(window)
                                   Catch ex As Exception
                                       failure = ex
                                   End Try
                                   window.Close()
                               End Sub
        timer.Start()
        Assert.Equal(0, RevitHost.Host.Main({IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BimParameterTools.addin"), command}))
        If failure IsNot Nothing Then Throw New Exception("", failure)
    End Sub

    ''' <summary>Types the route's rows: 序号 桩号 X Y Z 方位角, separated by spaces.</summary>
    Public Sub TypeRoute(ByVal window As FmBrigeSuper, ByVal ParamArray rows As String())
        For Each row In rows
            window.DataGridView1.Rows.Add(row.Split(" "c))
        Next
    End Sub

    Public Sub SelectRows(ByVal window As FmBrigeSuper, ByVal ParamArray rows As Integer())
        window.DataGridView1.ClearSelection()
        For Each row In rows
            window.DataGridView1.Rows(row).Selected = True
        Next
    End Sub

    ''' <summary>Selects the rows first to last and takes them as the range with 起终点.</summary>
    Public Sub PickRange(ByVal window As FmBrigeSuper, ByVal first As Integer, ByVal last As Integer)
        SelectRows(window, Enumerable.Range(first, last - first + 1).ToArray())
        window.ContextMenuStrip1.Show(window.DataGridView1, Point.Empty)
        window.起终点ToolStripMenuItem.PerformClick()
        window.ContextMenuStrip1.Close()
    End Sub

    Public Sub AddProfile(ByVal window As FmBrigeSuper, ByVal family As String, ByVal void As Boolean)
        window.ComboBox1.SelectedItem = family
        window.CheckBox1.Checked = void
        window.Button4.PerformClick()
    End Sub

    Public Function TabTexts(ByVal window As FmBrigeSuper) As String()
        Return window.TabControl1.TabPages.Cast(Of TabPage)().Select(Function(p) p.Text).ToArray()
    End Function

    Public Function Table(ByVal window As FmBrigeSuper, ByVal tab As Integer) As DataGridView
        Return window.TabControl1.TabPages(tab).Controls(0)
    End Function
End Module
