' Part of the stand-in for Revit (the host's part): the sample project that the stand-in host opens,
' and the model printed as text once a command returns. The tests open the same sample.
Imports System.Text
Imports Autodesk.Revit.DB

Namespace RevitStandIn
    Public Module SampleProject
        Private ReadOnly Rectangle As String() = {"-0.5*宽度", "0", "0.5*宽度", "0", "0.5*宽度", "0", "0.5*宽度", "-1*高度",
                                                  "0.5*宽度", "-1*高度", "-0.5*宽度", "-1*高度", "-0.5*宽度", "-1*高度", "-0.5*宽度", "0"}

        ''' <summary>Materials, a project base point off the origin, profile families, a framing family and views.</summary>
        Public Function Open() As Document
            Dim project As New Document(New Autodesk.Revit.ApplicationServices.Application) With {.Title = "项目1"}
            project.Elements.AddRange({New View With {.Name = "标高 1"}, New View3D With {.Name = "{三维}"},
                                       New BasePoint With {.Name = "项目基点", .Position = New XYZ(10, 20, 1)}})
            For Each name In {"混凝土，现场浇注灰色", "混凝土 - 预制", "钢"}
                project.Elements.Add(New Material With {.Name = name})
            Next
            AddProfileFamily(project, "箱梁", BuiltInParameterGroup.PG_GEOMETRY, 12000, 2000, Rectangle)
            AddProfileFamily(project, "箱室", BuiltInParameterGroup.PG_GEOMETRY, 4000, 1200, Rectangle)
            AddProfileFamily(project, "横隔板", BuiltInParameterGroup.PG_TEXT, 10000, 1500, Rectangle)
            AddProfileFamily(project, "开口", BuiltInParameterGroup.PG_GEOMETRY, 8000, 1000, Rectangle.Skip(4).ToArray())
            Dim framing = NewFamilyDocument(project, "混凝土矩形梁", "结构框架", FamilyPlacementType.CurveDrivenStructural)
            framing.FamilyManager.NewType("300 x 600mm")
            framing.LoadFamily(project)
            Return project
        End Function

        ''' <summary>Loads a generic-model profile family with the type 标准 and its lengths 宽度 and 高度
        ''' (millimetres), whose lines run through the coordinates, four to a line.</summary>
        Public Function AddProfileFamily(project As Document, name As String, group As BuiltInParameterGroup,
                                         width As Double, height As Double, ParamArray coordinates As String()) As Family
            Dim definition = NewFamilyDocument(project, name, "常规模型", FamilyPlacementType.OneLevelBased)
            Dim type = definition.FamilyManager.NewType("标准")
            definition.FamilyManager.AddParameter("宽度", group, ParameterType.Length, True)
            definition.FamilyManager.AddParameter("高度", group, ParameterType.Length, True)
            type.Values("宽度") = width / 304.8
            type.Values("高度") = height / 304.8
            For i = 0 To coordinates.Length - 1 Step 4
                definition.Elements.Add(New ProfileLine With {.Coordinates = coordinates.Skip(i).Take(4).ToArray()})
            Next
            Return definition.LoadFamily(project)
        End Function

        Private Function NewFamilyDocument(project As Document, name As String, category As String, placement As FamilyPlacementType) As Document
            Return New Document(project.Application) With {.Title = name, .FamilyCategory = New Category With {.Name = category}, .PlacementType = placement}
        End Function

        ''' <summary>Each family with its types and forms (points in feet), then each instance.</summary>
        Public Function Describe(project As Document) As String
            Dim text As New StringBuilder
            For Each family In project.Elements.OfType(Of Family)()
                text.AppendLine("family " & family.Name & " (" & family.FamilyCategory.Name & ") types: " &
                                String.Join(", ", project.Elements.OfType(Of FamilySymbol)().Where(Function(s) s.Family Is family).Select(Function(s) s.Name)))
                For Each form In family.Definition.Elements.OfType(Of Form)()
                    Dim material = form.Parameter(BuiltInParameter.MATERIAL_ID_PARAM).AssociatedParameter
                    text.AppendLine("  " & form.Kind & If(form.IsSolid, " solid", " void") & ", material parameter: " & If(material?.Definition.Name, "none"))
                    For Each profile In form.Profiles
                        text.AppendLine("    profile " & String.Join(" ", profile))
                    Next
                Next
            Next
            For Each instance In project.Elements.OfType(Of FamilyInstance)()
                Dim material As ElementId = instance.Parameter("材质")?.Value
                text.AppendLine("instance " & instance.Symbol.Family.Name & " : " & instance.Name & " at " & instance.Position.ToString() &
                                ", material: " & material?.Element.Name &
                                ", type comments: " & instance.Symbol.Parameter(BuiltInParameter.ALL_MODEL_TYPE_COMMENTS).Value &
                                ", comments: " & instance.Parameter(BuiltInParameter.ALL_MODEL_INSTANCE_COMMENTS).Value)
            Next
            Return text.ToString()
        End Function
    End Module
End Namespace
