' Stand-in for the Revit API (Autodesk.Revit.DB, .DB.Structure, .Creation, .ApplicationServices).
' Revit is a CAD host that this machine doesn't have; this keeps its model in memory with only the
' members that BimParameterTools, its commands and the stand-in host call: documents of elements,
' transactions that roll back, families loaded from family documents, profile curves that follow
' the instance's parameters, placement and rotation, and loft and extrusion forms.
Imports System.IO

Namespace Autodesk.Revit.DB

    Public Enum BuiltInParameter
        MATERIAL_ID_PARAM
        ALL_MODEL_TYPE_COMMENTS
        ALL_MODEL_INSTANCE_COMMENTS
    End Enum

    Public Enum BuiltInParameterGroup
        PG_GEOMETRY
        PG_TEXT
        PG_MATERIALS
        PG_IDENTITY_DATA
    End Enum

    Public Enum ParameterType
        Length
        Material
    End Enum

    Public Enum FamilyPlacementType
        OneLevelBased
        Adaptive
        CurveDrivenStructural
    End Enum

    Public Enum ViewDetailLevel
        Coarse
        Medium
        Fine
    End Enum

    Public Class XYZ
        Public Shared ReadOnly Zero As New XYZ(0, 0, 0)
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Function Add(p As XYZ) As XYZ
            Return New XYZ(X + p.X, Y + p.Y, Z + p.Z)
        End Function

        Public Function Subtract(p As XYZ) As XYZ
            Return New XYZ(X - p.X, Y - p.Y, Z - p.Z)
        End Function

        Public Function Multiply(value As Double) As XYZ
            Return New XYZ(X * value, Y * value, Z * value)
        End Function

        Public Function CrossProduct(p As XYZ) As XYZ
            Return New XYZ(Y * p.Z - Z * p.Y, Z * p.X - X * p.Z, X * p.Y - Y * p.X)
        End Function

        Public Function GetLength() As Double
            Return Math.Sqrt(X * X + Y * Y + Z * Z)
        End Function

        Public Overrides Function ToString() As String
            Return "(" & String.Join(", ", {X, Y, Z}.Select(Function(v) Trim(Str(Math.Round(v, 3))))) & ")"
        End Function
    End Class

    ''' <summary>A turn about the vertical axis followed by a move to Origin.</summary>
    Public Class Transform
        ''' <summary>
        ''' This stub can only turn about the vertical axis and then move to Origin. Revit's
        ''' Transform maps points through a full set of basis vectors.
        ''' </summary>
        Public Property Origin As XYZ
        Friend Angle As Double

        Public Function OfPoint(p As XYZ) As XYZ
            Return New XYZ(Origin.X + p.X * Math.Cos(Angle) - p.Y * Math.Sin(Angle),
                           Origin.Y + p.X * Math.Sin(Angle) + p.Y * Math.Cos(Angle), Origin.Z + p.Z)
        End Function
    End Class

    Public Class Plane
        Public ReadOnly Property Origin As XYZ
        Public ReadOnly Property Normal As XYZ

        Friend Sub New(origin As XYZ, normal As XYZ)
            Me.Origin = origin
            Me.Normal = normal
        End Sub
    End Class

    Public Class GeometryObject
    End Class

    Public Class GeometryElement
        Inherits List(Of GeometryObject)
    End Class

    Public Class Curve
        Inherits GeometryObject
        Private ReadOnly _ends As XYZ()
        Public ReadOnly IsBound As Boolean = True
        Public Property Reference As Reference

        Protected Sub New(p0 As XYZ, p1 As XYZ)
            _ends = {p0, p1}
        End Sub

        Public Function GetEndPoint(index As Integer) As XYZ
            Return _ends(index)
        End Function

        Public Function CreateTransformed(t As Transform) As Curve
            Return Line.CreateBound(t.OfPoint(_ends(0)), t.OfPoint(_ends(1)))
        End Function
    End Class

    Public Class Line
        Inherits Curve

        Private Sub New(p0 As XYZ, p1 As XYZ)
            MyBase.New(p0, p1)
        End Sub

        Public Shared Function CreateBound(p0 As XYZ, p1 As XYZ) As Line
            Return New Line(p0, p1)
        End Function
    End Class

    ''' <summary>Points at the curve of a model curve, as lofts and extrusions take them.</summary>
    Public Class Reference
        Friend ReadOnly Curve As Curve

        Friend Sub New(curve As Curve)
            Me.Curve = curve
        End Sub
    End Class

    Public Class RevitArray(Of T)
        Inherits List(Of T)

        Public Sub Append(item As T)
            Add(item)
        End Sub

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Count = 0
            End Get
        End Property
    End Class

    Public Class CurveArray
        Inherits RevitArray(Of Curve)
    End Class

    Public Class ReferenceArray
        Inherits RevitArray(Of Reference)
    End Class

    Public Class ReferenceArrayArray
        Inherits RevitArray(Of ReferenceArray)
    End Class

    Public Class Options
        Public Property DetailLevel As ViewDetailLevel
    End Class

    Public Class ElementSet
    End Class

    Public Class ElementId
        Friend ReadOnly Element As Element

        Friend Sub New(element As Element)
            Me.Element = element
        End Sub
    End Class

    Public Class Definition
        Public Property Name As String
        Public Property ParameterGroup As BuiltInParameterGroup
    End Class

    ''' <summary>A value: a length in feet (shown in millimetres), a text or a material's id.</summary>
    Public Class Parameter
        Public ReadOnly Property Definition As New Definition
        Public Property IsReadOnly As Boolean
        Public Property Value As Object
        Public Property AssociatedParameter As FamilyParameter

        Public Sub New(name As String, group As BuiltInParameterGroup, value As Object)
            Definition.Name = name
            Definition.ParameterGroup = group
            Me.Value = value
        End Sub

        Public Function AsValueString() As String
            ' Always converts to millimetres, whatever the document's units are. Revit's
            ' AsValueString formats the value in the document's display units.
            If TypeOf Value Is Double Then Return Trim(Str(Math.Round(CDbl(Value) * 304.8, 3)))
            Return CStr(Value)
        End Function

        Public Function SetValueString(text As String) As Boolean
            ' Reads the text as millimetres with Val, so text that isn't a number gives 0, and the
            ' method always returns True. Revit parses the text in the document's units and
            ' returns False when it can't.
            Value = Val(text) / 304.8
            Return True
        End Function

        Public Function [Set](newValue As Object) As Boolean
            Value = newValue
            Return True
        End Function
    End Class

    Public Class Element
        Public ReadOnly Property Id As ElementId
        Public Property Name As String
        Public ReadOnly Property Parameters As New List(Of Parameter)

        Public Sub New()
            Id = New ElementId(Me)
        End Sub

        Public Function Parameter(name As String) As Parameter
            Return Parameters.Find(Function(p) p.Definition.Name = name)
        End Function

        ''' <summary>Every element has the built-in parameters; each is made on first use.</summary>
        Public Function Parameter(builtIn As BuiltInParameter) As Parameter
            If Parameter(builtIn.ToString()) Is Nothing Then
                Parameters.Add(New Parameter(builtIn.ToString(), BuiltInParameterGroup.PG_IDENTITY_DATA, Nothing))
            End If
            Return Parameter(builtIn.ToString())
        End Function
    End Class

    Public Class Material
        Inherits Element
    End Class

    Public Class View
        Inherits Element
    End Class

    Public Class View3D
        Inherits View
    End Class

    Public Class BasePoint
        Inherits Element
        Public Property Position As XYZ

        Public Shared Function GetProjectBasePoint(document As Document) As BasePoint
            Return document.Elements.OfType(Of BasePoint)().First()
        End Function
    End Class

    Public Class Category
        Public Property Name As String
    End Class

    Public Class Family
        Inherits Element
        Public Property FamilyCategory As Category
        Public Property FamilyPlacementType As FamilyPlacementType
        ''' <summary>The family's own document, which EditFamily opens.</summary>
        Public Property Definition As Document
    End Class

    Public Class FamilySymbol
        Inherits Element
        Public Property Family As Family
        Friend Type As FamilyType
    End Class

    ''' <summary>A line of a profile family, each coordinate in millimetres or "factor*parameter".</summary>
    Public Class ProfileLine
        Inherits Element
        Public Property Coordinates As String()
    End Class

    Public Class FamilyInstance
        Inherits Element
        Public Property Symbol As FamilySymbol
        Public Property Position As XYZ
        Public Property Rotation As Double

        Public Function GetTransform() As Transform
            Return New Transform With {.Origin = Position, .Angle = Rotation}
        End Function

        ''' <summary>The type's profile lines in the XZ plane, sized by this instance's lengths.</summary>
        Public Function GetOriginalGeometry(options As Options) As GeometryElement
            Dim geometry As New GeometryElement
            For Each profileLine In Symbol.Family.Definition.Elements.OfType(Of ProfileLine)()
                Dim c = profileLine.Coordinates.Select(AddressOf Evaluate).ToArray()
                geometry.Add(Line.CreateBound(New XYZ(c(0), 0, c(1)), New XYZ(c(2), 0, c(3))))
            Next
            Return geometry
        End Function

        Private Function Evaluate(coordinate As String) As Double
            Dim parts = coordinate.Split("*"c)
            If parts.Length = 1 Then Return Val(coordinate) / 304.8
            Return Val(parts(0)) * CDbl(Parameter(parts(1)).Value)
        End Function
    End Class

    Public Class SketchPlane
        Inherits Element
        Public Property Plane As Plane

        Public Shared Function Create(document As Document, plane As Plane) As SketchPlane
            Return document.Add(New SketchPlane With {.Plane = plane})
        End Function
    End Class

    Public Class ModelCurve
        Inherits Element
        Public Property GeometryCurve As Curve
    End Class

    ''' <summary>A loft or an extrusion; an extrusion's second profile is its far face.</summary>
    Public Class Form
        Inherits Element
        Public Property Kind As String
        Public Property IsSolid As Boolean
        Public ReadOnly Property Profiles As New List(Of List(Of XYZ))
    End Class

    Public Class FamilyParameter
        Public ReadOnly Property Definition As New Definition
    End Class

    Public Class FamilyType
        Public Property Name As String
        Public ReadOnly Property Values As New Dictionary(Of String, Object)
    End Class

    Public Class FamilyManager
        Public ReadOnly Property Parameters As New List(Of FamilyParameter)
        Public ReadOnly Property Types As New List(Of FamilyType)

        ''' <summary>Every family parameter here is an instance parameter.</summary>
        Public Function AddParameter(name As String, group As BuiltInParameterGroup, type As ParameterType, isInstance As Boolean) As FamilyParameter
            Dim parameter As New FamilyParameter
            parameter.Definition.Name = name
            parameter.Definition.ParameterGroup = group
            Parameters.Add(parameter)
            Return parameter
        End Function

        Public Sub AssociateElementParameterToFamilyParameter(elementParameter As Parameter, familyParameter As FamilyParameter)
            elementParameter.AssociatedParameter = familyParameter
        End Sub

        Public Function NewType(name As String) As FamilyType
            If Types.Exists(Function(t) t.Name = name) Then Throw New ArgumentException("The type name " & name & " is already in use.")
            Dim type As New FamilyType With {.Name = name}
            Types.Add(type)
            Return type
        End Function
    End Class

    Public Class FilteredElementCollector
        Private _elements As IEnumerable(Of Element)

        Public Sub New(document As Document)
            _elements = document.Elements
        End Sub

        Public Function OfClass(type As Type) As FilteredElementCollector
            _elements = _elements.Where(AddressOf type.IsInstanceOfType)
            Return Me
        End Function

        Public Function ToElements() As IList(Of Element)
            Return _elements.ToList()
        End Function
    End Class

    Public Class ElementTransformUtils
        ''' <summary>Turns an instance about a vertical axis: its point moves round, its heading turns.</summary>
        Public Shared Sub RotateElement(document As Document, elementId As ElementId, axis As Line, angle As Double)
            Dim instance As FamilyInstance = elementId.Element
            Dim turn As New Transform With {.Origin = axis.GetEndPoint(0), .Angle = angle}
            instance.Position = turn.OfPoint(instance.Position.Subtract(turn.Origin))
            instance.Rotation += angle
        End Sub
    End Class

    Public Enum FailureProcessingResult
        [Continue]
    End Enum

    Public Interface IFailuresPreprocessor
        Function PreprocessFailures(failuresAccessor As FailuresAccessor) As FailureProcessingResult
    End Interface

    Public Class FailuresAccessor
        Friend ReadOnly Warnings As List(Of String)

        Friend Sub New(warnings As List(Of String))
            Me.Warnings = warnings
        End Sub

        Public Sub DeleteAllWarnings()
            Warnings.Clear()
        End Sub
    End Class

    Public Class FailureHandlingOptions
        Friend Preprocessor As IFailuresPreprocessor

        Public Function SetFailuresPreprocessor(preprocessor As IFailuresPreprocessor) As FailureHandlingOptions
            Me.Preprocessor = preprocessor
            Return Me
        End Function
    End Class

    ''' <summary>Keeps the elements at Start; a roll-back puts them back.</summary>
    Public Class TransactionGroup
        Protected ReadOnly Document As Document
        Private _before As List(Of Element)

        Public Sub New(document As Document, name As String)
            Me.Document = document
        End Sub

        Public Overridable Sub Start()
            _before = New List(Of Element)(Document.Elements)
        End Sub

        ''' <summary>A group, like Revit's, can't roll back over a transaction still open in it.</summary>
        Public Sub RollBack()
            If Not TypeOf Me Is Transaction AndAlso Document.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("A transaction in the group is still open.")
            Document.Elements.Clear()
            Document.Elements.AddRange(_before)
            Document.OpenTransaction = Nothing
        End Sub

        Public Sub Assimilate()
            _before = Nothing
        End Sub
    End Class

    Public Class Transaction
        Inherits TransactionGroup
        Private _options As New FailureHandlingOptions
        Friend ReadOnly Warnings As New List(Of String)

        Public Sub New(document As Document, name As String)
            MyBase.New(document, name)
        End Sub

        Public Overrides Sub Start()
            If Document.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("The document already has an open transaction.")
            MyBase.Start()
            Document.OpenTransaction = Me
        End Sub

        ''' <summary>Hands the warnings to the preprocessor; those it keeps are shown.</summary>
        Public Sub Commit()
            If _options.Preprocessor IsNot Nothing Then _options.Preprocessor.PreprocessFailures(New FailuresAccessor(Warnings))
            ' Remaining warnings are written to the console. Revit would show them to the user in
            ' a dialog instead.
            For Each warning In Warnings
                Console.WriteLine("警告: " & warning)
            Next
            Warnings.Clear()
            Document.OpenTransaction = Nothing
        End Sub

        Public Function GetFailureHandlingOptions() As FailureHandlingOptions
            Return _options
        End Function

        Public Sub SetFailureHandlingOptions(options As FailureHandlingOptions)
            _options = options
        End Sub
    End Class

    Public Class Document
        Private Shared ReadOnly Saved As New Dictionary(Of String, Document)
        Public ReadOnly Property Elements As New List(Of Element)
        Public ReadOnly Property Application As ApplicationServices.Application
        Public ReadOnly Property FamilyManager As New FamilyManager
        Public ReadOnly Property Create As Creation.Document
        Public ReadOnly Property FamilyCreate As Creation.FamilyItemFactory
        Public Property Title As String
        Public Property Template As String
        Public Property FamilyCategory As Category
        Public Property PlacementType As FamilyPlacementType
        Friend OpenTransaction As Transaction

        Public Sub New(application As ApplicationServices.Application)
            Me.Application = application
            Create = New Creation.Document(Me)
            FamilyCreate = New Creation.FamilyItemFactory(Me)
        End Sub

        ''' <summary>Adds an element; Revit changes a document only inside an open transaction.</summary>
        Public Function Add(Of T As Element)(element As T) As T
            RequireTransaction()
            Elements.Add(element)
            Return element
        End Function

        Private Sub RequireTransaction()
            If OpenTransaction Is Nothing Then Throw New InvalidOperationException("The document has no open transaction.")
        End Sub

        Public Function EditFamily(family As Family) As Document
            Return family.Definition
        End Function

        ''' <summary>Loads this family document's family into the target, which must have no open transaction.</summary>
        Public Function LoadFamily(target As Document) As Family
            If target.OpenTransaction IsNot Nothing Then Throw New InvalidOperationException("The target document has an open transaction.")
            Return target.AddFamily(Me, Title)
        End Function

        ''' <summary>Loads a saved family file under its base name.</summary>
        Public Function LoadFamily(filePath As String) As Boolean
            RequireTransaction()
            If Not File.Exists(filePath) Then Return False
            AddFamily(Saved(filePath), Path.GetFileNameWithoutExtension(filePath.Split("\"c).Last()))
            Return True
        End Function

        Private Function AddFamily(definition As Document, name As String) As Family
            Dim family = Elements.OfType(Of Family)().FirstOrDefault(Function(f) f.Name = name)
            If family IsNot Nothing Then Return family
            family = New Family With {.Name = name, .FamilyCategory = definition.FamilyCategory,
                                      .FamilyPlacementType = definition.PlacementType, .Definition = definition}
            Elements.Add(family)
            For Each type In definition.FamilyManager.Types
                Elements.Add(New FamilySymbol With {.Name = type.Name, .Family = family, .Type = type})
            Next
            Return family
        End Function

        Public Sub SaveAs(filePath As String)
            ' Writes only one line per element, its type name and its name, and keeps the document
            ' in memory under the path. Revit writes a real family file that can be opened again.
            File.WriteAllLines(filePath, Elements.Select(Function(e) e.GetType().Name & " " & e.Name))
            Saved(filePath) = Me
        End Sub

        Public Function Close(saveModified As Boolean) As Boolean
            ' Always returns True and leaves the document as it is. Revit's Close closes the
            ' document.
            Return True
        End Function

        ''' <summary>Deletes an element with what rests on it: a family's types, a type's instances.</summary>
        Public Sub Delete(elementId As ElementId)
            RequireTransaction()
            Elements.RemoveAll(Function(e) RestsOn(e, elementId.Element))
        End Sub

        Private Shared Function RestsOn(e As Element, target As Element) As Boolean
            If e Is target Then Return True
            If TypeOf e Is FamilySymbol Then Return RestsOn(DirectCast(e, FamilySymbol).Family, target)
            Return TypeOf e Is FamilyInstance AndAlso RestsOn(DirectCast(e, FamilyInstance).Symbol, target)
        End Function
    End Class

End Namespace

Namespace Autodesk.Revit.DB.Structure
    Public Enum StructuralType
        NonStructural
    End Enum
End Namespace

Namespace Autodesk.Revit.ApplicationServices
    Public Class Application
        Public ReadOnly Property Create As New Creation.Application
        ''' <summary>
        ''' A fixed value here. Revit reports the version of the application that is running.
        ''' </summary>
        Public ReadOnly Property VersionNumber As String = "2020"

        ''' <summary>Every new family is an adaptive generic model; the template is only noted.</summary>
        Public Function NewFamilyDocument(templateFileName As String) As DB.Document
            Return New DB.Document(Me) With {.Title = "族1", .Template = templateFileName,
                .FamilyCategory = New DB.Category With {.Name = "常规模型"}, .PlacementType = DB.FamilyPlacementType.Adaptive}
        End Function
    End Class
End Namespace

Namespace Autodesk.Revit.Creation
    Public Class ItemFactoryBase
        Protected ReadOnly Document As DB.Document

        Friend Sub New(document As DB.Document)
            Me.Document = document
        End Sub

        ''' <summary>Places a type with its instance parameters at the type's values.</summary>
        Public Function NewFamilyInstance(location As DB.XYZ, symbol As DB.FamilySymbol, structuralType As DB.Structure.StructuralType) As DB.FamilyInstance
            If symbol Is Nothing Then Throw New ArgumentNullException(NameOf(symbol))
            Dim twin = Document.Elements.OfType(Of DB.FamilyInstance)().Any(Function(i) i.Symbol Is symbol AndAlso i.Position.Subtract(location).GetLength() < 0.001)
            Dim instance = Document.Add(New DB.FamilyInstance With {.Name = symbol.Name, .Symbol = symbol, .Position = location})
            If twin Then Document.OpenTransaction.Warnings.Add("同一位置有相同实例：" & symbol.Name)
            For Each p In symbol.Family.Definition.FamilyManager.Parameters
                Dim value As Object = Nothing
                symbol.Type.Values.TryGetValue(p.Definition.Name, value)
                instance.Parameters.Add(New DB.Parameter(p.Definition.Name, p.Definition.ParameterGroup, value))
            Next
            Return instance
        End Function
    End Class

    Public Class Document
        Inherits ItemFactoryBase

        Friend Sub New(document As DB.Document)
            MyBase.New(document)
        End Sub
    End Class

    Public Class FamilyItemFactory
        Inherits ItemFactoryBase

        Friend Sub New(document As DB.Document)
            MyBase.New(document)
        End Sub

        Public Function NewModelCurve(curve As DB.Curve, sketchPlane As DB.SketchPlane) As DB.ModelCurve
            Dim copy = DB.Line.CreateBound(curve.GetEndPoint(0), curve.GetEndPoint(1))
            copy.Reference = New DB.Reference(copy)
            Return Document.Add(New DB.ModelCurve With {.GeometryCurve = copy})
        End Function

        Public Function NewLoftForm(isSolid As Boolean, profiles As DB.ReferenceArrayArray) As DB.Form
            If profiles.Count < 2 Then Throw New ArgumentException("A loft needs at least two profiles.")
            Return NewForm("loft", isSolid, profiles.Select(AddressOf PointsOf))
        End Function

        Public Function NewExtrusionForm(isSolid As Boolean, profile As DB.ReferenceArray, direction As DB.XYZ) As DB.Form
            If profile.IsEmpty OrElse direction.GetLength() < 0.000001 Then Throw New ArgumentException("An extrusion needs a profile and a direction.")
            Dim face = PointsOf(profile)
            Return NewForm("extrusion", isSolid, {face, face.Select(Function(p) p.Add(direction)).ToList()})
        End Function

        Private Function NewForm(kind As String, isSolid As Boolean, profiles As IEnumerable(Of List(Of DB.XYZ))) As DB.Form
            Dim form = Document.Add(New DB.Form With {.Kind = kind, .IsSolid = isSolid})
            form.Profiles.AddRange(profiles)
            Return form
        End Function

        ''' <summary>The end points of a profile's curves, each once, in the order they come.</summary>
        Private Shared Function PointsOf(profile As DB.ReferenceArray) As List(Of DB.XYZ)
            Dim points As New List(Of DB.XYZ)
            For Each reference In profile
                For Each p In {reference.Curve.GetEndPoint(0), reference.Curve.GetEndPoint(1)}
                    If Not points.Any(Function(q) q.Subtract(p).GetLength() < 0.001) Then points.Add(p)
                Next
            Next
            Return points
        End Function
    End Class

    Public Class Application
        ''' <summary>The plane through the first curve's start, normal to the first two curves that cross.</summary>
        Public Function NewPlane(curves As DB.CurveArray) As DB.Plane
            Dim origin = curves(0).GetEndPoint(0)
            Dim first = curves(0).GetEndPoint(1).Subtract(origin)
            For Each c In curves
                Dim normal = first.CrossProduct(c.GetEndPoint(1).Subtract(c.GetEndPoint(0)))
                If normal.GetLength() > 0.000001 Then Return New DB.Plane(origin, normal.Multiply(1 / normal.GetLength()))
            Next
            Throw New ArgumentException("The curves don't span a plane.")
        End Function
    End Class
End Namespace
