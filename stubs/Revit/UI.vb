' Stand-in for the Revit API's user interface part (Autodesk.Revit.UI, .Attributes): Revit is a CAD
' host that this machine doesn't have. The stand-in host (stubs/RevitHost) hands a command these.
Imports Autodesk.Revit.DB

Namespace Autodesk.Revit.UI
    Public Enum Result
        Failed = -1
        Succeeded = 0
        Cancelled = 1
    End Enum

    Public Interface IExternalCommand
        Function Execute(commandData As ExternalCommandData, ByRef message As String, elements As ElementSet) As Result
    End Interface

    Public Class ExternalCommandData
        Public Property Application As UIApplication
    End Class

    ''' <summary>The running host with one open project.</summary>
    Public Class UIApplication
        Public ReadOnly Property ActiveUIDocument As UIDocument
        Public ReadOnly Property Application As ApplicationServices.Application

        Public Sub New(document As Document)
            ActiveUIDocument = New UIDocument(document)
            Application = document.Application
        End Sub
    End Class

    Public Class UIDocument
        Public ReadOnly Property Document As Document
        Public Property ActiveView As View

        Public Sub New(document As Document)
            Me.Document = document
            ActiveView = document.Elements.OfType(Of View)().FirstOrDefault()
        End Sub

        Public Function GetOpenUIViews() As IList(Of UIView)
            Return {New UIView()}
        End Function
    End Class

    ''' <summary>An open view; with no screen to draw on, zooming has nothing to do.</summary>
    Public Class UIView
        Public Sub ZoomToFit()
        End Sub
    End Class
End Namespace

Namespace Autodesk.Revit.Attributes
    Public Enum TransactionMode
        Manual
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class TransactionAttribute
        Inherits Attribute
        Public ReadOnly Property Mode As TransactionMode

        Public Sub New(mode As TransactionMode)
            Me.Mode = mode
        End Sub
    End Class
End Namespace
