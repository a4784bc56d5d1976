Public Class GenerateTableFilesTests

    <Fact>
    Public Sub WritesOneFilePerTableAndSkipsIgnoredTables()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim server As New DatabaseServer With {.Name = "srv"}
        Dim db As New Database With {.DataSourceName = "ds"}
        server.Databases.Add("Shop", db)
        For Each name In {"Customer", "Audit"}
            Dim table As New TableLayout With {.Name = name, .Description = name & " rows"}
            table.Properties.Add("IgnoreTable", New PropertyValue(If(name = "Audit", "True", "False"), False))
            table.Properties.Add("IsView", New PropertyValue("False", False))
            For Each colName In {"Id", "Name"}
                Dim col As New Column With {.Name = colName, .IsKey = (colName = "Id"), .BaseDataType = "String"}
                col.Values.Add("NETDataType", New PropertyValue(If(col.IsKey, "Integer", "String"), False))
                col.Values.Add("IS_NULLABLE", New PropertyValue("NO", False))
                col.Values.Add("ISIDENTITY", New PropertyValue("NO", False))
                col.Values.Add("IsAssociation", New PropertyValue("False", False))
                table.Columns.Add(col)
            Next
            db.TableLayouts.Add(name, table)
        Next
        Dim layout As New LayoutTemplate
        Dim main As New MainLevelTemplate With {.PrefixTemplate = "Class <#shout(TableName)#> ' <#TableDescription#> on <#ServerName#>/<#DataSourceName#>" & vbLf,
                                                 .PostFixTemplate = "End Class ' <#AllFields#> <#FieldCount#>" & vbLf & "' <#ShortTime#>"}
        main.Sections.Add(New SectionTemplate With {.Description = "fields", .Detail = "  Dim <#FieldName#><#REP,#>" & vbLf})
        layout.MainLevels.Add(main)
        Dim parameters As New GenerateParameters
        parameters.Values("OutputDirectory") = folder
        parameters.Values("OutputFile") = "<#TableName#>.vb"
        parameters.Values("DatabaseName") = "Shop"
        parameters.Values("TemplateFile") = Path.Combine(folder, "layout.bin")
        parameters.Values("DatabaseFile") = Path.Combine(folder, "db.bin")
        Utils.SaveFile(parameters.Values("TemplateFile"), layout)
        Utils.SaveFile(parameters.Values("DatabaseFile"), server)
        Utils.SaveFile(Path.Combine(folder, "parameters.bin"), parameters)

        Dim generator As New GenerateCode
        generator.LoadGenerateProperties(Path.Combine(folder, "parameters.bin"))
        generator.LoadTemplate()
        generator.LoadDatabaseStructure()
        generator.ScriptLogic = "def shout(s):" & vbLf & "    return s.upper()"
        generator.GenerateOutput()

        Dim lines() As String = File.ReadAllText(Path.Combine(folder, "Customer.vb")).Split(CChar(vbLf))
        Assert.Equal({"Class CUSTOMER ' Customer rows on srv/ds", "  Dim Id,", "  Dim Name", "End Class ' Id AS Integer,Name AS String 2"}, lines.Take(4))
        Assert.True(DateTime.TryParse(lines(4).Substring(2), Nothing), lines(4))
        Assert.False(File.Exists(Path.Combine(folder, "Audit.vb")))
    End Sub

End Class
