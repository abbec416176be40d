' Stand-in for the part of Revit that starts an add-in: it opens the sample project, reads the
' add-in's manifest, creates the command named on its command line and calls its Execute, then
' prints the project's model.
Imports System.IO
Imports System.Reflection
Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI
Imports RevitStandIn

Public Module Host
    <STAThread>
    Public Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: RevitHost <manifest.addin> <command class>")
            Return 2
        End If
        Dim entry = XDocument.Load(args(0))...<AddIn>.First(Function(a) a.<FullClassName>.Value.EndsWith(args(1)))
        Dim assemblyPath = Path.Combine(Path.GetDirectoryName(Path.GetFullPath(args(0))), entry.<Assembly>.Value)
        Dim command As IExternalCommand = Activator.CreateInstance(Assembly.LoadFrom(assemblyPath).GetType(entry.<FullClassName>.Value))
        Dim project = SampleProject.Open()
        Dim message As String = ""
        Dim result = command.Execute(New ExternalCommandData With {.Application = New UIApplication(project)}, message, New ElementSet)
        Console.WriteLine(entry.<FullClassName>.Value & ": " & result.ToString() & " " & message)
        Console.Write(SampleProject.Describe(project))
        Return If(result = Result.Succeeded, 0, 1)
    End Function
End Module
