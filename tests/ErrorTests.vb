''' <summary>
''' Checks how the generator reports failures. A missing file, or a file holding the wrong type,
''' ends in a CodeGenException that carries the cause. An expression that fails to evaluate reports
''' its section by name, and a condition on an unknown global raises a CodeGenException.
''' </summary>
Public Class ErrorTests

    <Fact>
    Public Sub MissingOrWrongFilesRaiseCodeGenException()
        Dim folder As String = NewFolder()
        Dim parametersFile As String = Path.Combine(folder, "parameters.bin")
        Utils.SaveFile(parametersFile, New GenerateParameters)
        Dim generator As New GenerateCode

        ' none.bin never exists in the fresh folder, so the inner cause is FileNotFoundException.
        Assert.IsType(Of FileNotFoundException)(Assert.Throws(Of CodeGenException)(Sub() generator.LoadGenerateProperties(Path.Combine(folder, "none.bin"))).InnerException)
        Assert.IsType(Of FileNotFoundException)(Assert.Throws(Of CodeGenException)(Sub() generator.LoadDatabaseStructure(Path.Combine(folder, "none.bin"))).InnerException)
        ' The file holds GenerateParameters rather than a layout, so reading it as a template
        ' fails the cast.
        Assert.IsType(Of InvalidCastException)(Assert.Throws(Of CodeGenException)(Sub() generator.LoadTemplate(parametersFile)).InnerException)
    End Sub

    <Fact>
    Public Sub BadExpressionNamesItsSection()
        ' The script logic is empty and no column or table supplies undefined_name, so evaluating
        ' it fails.
        Dim main As MainLevelTemplate = NewMain("", "", New SectionTemplate With {.Description = "columns", .Detail = "<#undefined_name#>"})

        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() Generate(main, {NewTable("T", NewColumn("Id", "Integer"))}, ""))
        Assert.Contains("section columns", ex.Message)
    End Sub

    <Fact>
    Public Sub ConditionOnUnknownGlobalRaisesCodeGenException()
        Dim entry As New DataTypeTemplate With {.Level = 1, .Type = "Any Data Type", .FieldType = "All fields", .Template = "x"}
        ' No column value or table property carries this name, so reading it fails.
        entry.Conditions.Add(Cond("NoSuchGlobal", "1"))

        Assert.Throws(Of CodeGenException)(Function() Generate(NewMain("", "", Section("columns", entry)), {NewTable("T", NewColumn("Id", "Integer"))}, ""))
    End Sub

End Class
