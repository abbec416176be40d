''' <summary>
''' Shows a build's progress and elapsed time; closing it cancels the build.
''' </summary>
Public Class ProgressForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents ProgressBar1 As New ProgressBar With {.Location = New Point(12, 12), .Size = New Size(300, 23)}
    Friend WithEvents Label1 As New Label With {.Location = New Point(12, 44), .AutoSize = True}

    Public Sub New()
        Text = "建模中"
        ClientSize = New Size(324, 70)
        Controls.AddRange({ProgressBar1, Label1})
    End Sub
End Class
