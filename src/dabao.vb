Imports Autodesk.Revit.DB
Imports Autodesk.Revit.UI

''' <summary>
''' Lookups and conversions shared by the add-in's windows.
''' </summary>
Module dabao

    ''' <summary>
    ''' Scans every family in the document and returns the first whose name matches exactly, or
    ''' Nothing when none does.
    ''' </summary>
    Public Function FindFamily(ByVal doc As Document, ByVal name As String) As Family
        For Each f As Family In New FilteredElementCollector(doc).OfClass(GetType(Family)).ToElements()
            If f.Name = name Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first type whose own name and family name both match, or Nothing. A type name
    ''' alone is not enough, since two families can each have a type of the same name.
    ''' </summary>
    Public Function FindType(ByVal doc As Document, ByVal familyName As String, ByVal typeName As String) As FamilySymbol
        For Each s As FamilySymbol In New FilteredElementCollector(doc).OfClass(GetType(FamilySymbol)).ToElements()
            If s.Family.Name = familyName And s.Name = typeName Then Return s
        Next
        Return Nothing
    End Function

    ''' <summary>The names of the families of a category, or Nothing when there are none.</summary>
    Public Function GatherFamilyArray(ByVal doc As Document, ByVal categoryName As String) As String()
        ' Keeps the families whose category name matches the given one.
        Return GatherFamilyArray(doc, Function(f) f.FamilyCategory.Name = categoryName)
    End Function

    Public Function GatherFamilyArray(ByVal doc As Document, ByVal placement As FamilyPlacementType) As String()
        Return GatherFamilyArray(doc, Function(f) f.FamilyPlacementType = placement)
    End Function

    ''' <summary>
    ''' Both public overloads pass their test here. An empty result becomes Nothing rather than an
    ''' empty array, which is the case WriteCombobox checks for.
    ''' </summary>
    Private Function GatherFamilyArray(ByVal doc As Document, ByVal wanted As Func(Of Family, Boolean)) As String()
        Dim names = New FilteredElementCollector(doc).OfClass(GetType(Family)).ToElements().Cast(Of Family)().Where(wanted).Select(Function(f) f.Name).ToArray()
        If names.Length = 0 Then Return Nothing
        Return names
    End Function

    ''' <summary>Warnings raised in the transaction are deleted when it commits, with no dialog.</summary>
    Public Sub IgnoreError(ByVal t As Transaction)
        ' The preprocessor is read when the transaction commits, so this call must come before
        ' Commit.
        t.SetFailureHandlingOptions(t.GetFailureHandlingOptions().SetFailuresPreprocessor(New WarningSwallower))
    End Sub

    Private Class WarningSwallower
        Implements IFailuresPreprocessor

        Public Function PreprocessFailures(ByVal failuresAccessor As FailuresAccessor) As FailureProcessingResult Implements IFailuresPreprocessor.PreprocessFailures
            ' Only warnings are removed. Returning Continue lets the commit go ahead with anything
            ' else that remains.
            failuresAccessor.DeleteAllWarnings()
            Return FailureProcessingResult.Continue
        End Function
    End Class

    ''' <summary>A value in 米, 毫米 or 英尺 in Revit's internal feet.</summary>
    Public Function dwzh(ByVal value As Double, ByVal unit As String) As Double
        ' Converts to feet by dividing. For example, 3 米 gives 3 / 0.3048 ≈ 9.843 feet, and 3000
        ' 毫米 gives the same. Any other unit string, 英尺 included, returns the value unchanged.
        Select Case unit
            Case "米"
                Return value / 0.3048
            Case "毫米"
                Return value / 304.8
            Case Else
                Return value
        End Select
    End Function

    ''' <summary>The project base point in the unit.</summary>
    Public Function BasePoint(ByVal doc As Document, ByVal unit As String) As XYZ
        ' Multiplying by 1 / dwzh(1, unit) turns feet back into the unit. For 毫米, dwzh(1) is
        ' 1/304.8, so the factor is 304.8, and a coordinate of 10 feet becomes 3048.
        Return Autodesk.Revit.DB.BasePoint.GetProjectBasePoint(doc).Position.Multiply(1 / dwzh(1, unit))
    End Function

    Public Sub threeD(ByVal uiapp As UIApplication)
        ' Activates the first 3D view the collector yields and stops there. With no 3D view, the
        ' active view stays as it was.
        For Each v As View3D In New FilteredElementCollector(uiapp.ActiveUIDocument.Document).OfClass(GetType(View3D)).ToElements()
            uiapp.ActiveUIDocument.ActiveView = v
            Exit For
        Next
    End Sub

    Public Sub ZoomE(ByVal uiapp As UIApplication)
        ' Zooms every open view, not just the active one.
        For Each v As UIView In uiapp.ActiveUIDocument.GetOpenUIViews()
            v.ZoomToFit()
        Next
    End Sub

    ''' <summary>True when the name holds a character that a file name may not.</summary>
    Public Function HasInvalidFileNameChar(ByVal name As String) As Boolean
        ' The doubled quote in the literal is a single quote character, so quotes are caught too.
        Return name.IndexOfAny("\:;/{}[]|<>*?`~""".ToCharArray()) >= 0
    End Function

    Public Sub WriteCombobox(ByVal combo As ComboBox, ByVal names As String())
        ' Clears the list first so earlier items don't remain. With Nothing, the box is left empty
        ' with no selection; otherwise the first name is selected.
        combo.Items.Clear()
        If names Is Nothing Then Exit Sub
        combo.Items.AddRange(names)
        combo.SelectedIndex = 0
    End Sub

    ''' <summary>Widens the drop-down to the longest item.</summary>
    Public Sub AutoWidthCombobox(ByVal combo As ComboBox)
        ' The width only grows. Each item's text width plus the scroll bar width is compared with
        ' the current width, so the final width is the larger of the old width and the widest
        ' item.
        For Each item As Object In combo.Items
            combo.DropDownWidth = Math.Max(combo.DropDownWidth, TextRenderer.MeasureText(item.ToString(), combo.Font).Width + SystemInformation.VerticalScrollBarWidth)
        Next
    End Sub

End Module
