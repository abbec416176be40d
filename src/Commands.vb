Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' Opens the superstructure window for one category of project.
''' </summary>
Public MustInherit Class SuperstructureCommand
    Implements IExternalCommand

    ''' <summary>
    ''' Revit external commands that each open a modal window. Road, bridge and tunnel commands
    ''' share SuperstructureCommand: each subclass constructor passes one fixed category string (道路,
    ''' 桥梁 or 隧道), and Execute hands that string with the application to FmBrigeSuper.
    ''' DataEntryCommand instead gives DataEntryForm the active document.
    ''' </summary>
    Private ReadOnly _category As String

    Protected Sub New(ByVal category As String)
        _category = category
    End Sub

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        ' Using disposes the window once ShowDialog returns, however the dialog was closed.
        Using window As New FmBrigeSuper(commandData.Application, _category)
            window.ShowDialog()
        End Using
        ' Succeeded is returned whatever happened in the dialog, so Revit never sees a cancel or
        ' failure from these commands.
        Return Result.Succeeded
    End Function
End Class

<Transaction(TransactionMode.Manual)>
Public Class RoadCommand
    Inherits SuperstructureCommand

    Public Sub New()
        MyBase.New("道路")
    End Sub
End Class

<Transaction(TransactionMode.Manual)>
Public Class BridgeCommand
    Inherits SuperstructureCommand

    Public Sub New()
        MyBase.New("桥梁")
    End Sub
End Class

<Transaction(TransactionMode.Manual)>
Public Class TunnelCommand
    Inherits SuperstructureCommand

    Public Sub New()
        MyBase.New("隧道")
    End Sub
End Class

<Transaction(TransactionMode.Manual)>
Public Class DataEntryCommand
    Implements IExternalCommand

    Public Function Execute(ByVal commandData As ExternalCommandData, ByRef message As String, ByVal elements As ElementSet) As Result Implements IExternalCommand.Execute
        Using window As New DataEntryForm(commandData.Application.ActiveUIDocument.Document)
            window.ShowDialog()
        End Using
        Return Result.Succeeded
    End Function
End Class
