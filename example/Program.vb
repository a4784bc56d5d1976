' Generates a class for each of two tables into the folder given as the first argument.
Module Program

    ''' <summary>
    ''' Key columns get ISIDENTITY "YES" and all others get "NO". Templates read the NETDataType,
    ''' IS_NULLABLE, ISIDENTITY and IsAssociation entries, so each column needs all four.
    ''' </summary>
    Function NewColumn(ByVal name As String, ByVal netType As String, ByVal isKey As Boolean, ByVal nullable As String) As Column
        Dim col As New Column With {.Name = name, .IsKey = isKey, .BaseDataType = netType, .GenericType = netType}
        col.Values.Add("NETDataType", New PropertyValue(netType, False))
        col.Values.Add("IS_NULLABLE", New PropertyValue(nullable, False))
        col.Values.Add("ISIDENTITY", New PropertyValue(If(isKey, "YES", "NO"), False))
        col.Values.Add("IsAssociation", New PropertyValue("False", False))
        Return col
    End Function

    ''' <summary>
    ''' Both IgnoreTable and IsView start as "False", so neither table is skipped. Columns keep the
    ''' order they are passed in.
    ''' </summary>
    Function NewTable(ByVal name As String, ByVal ParamArray columns() As Column) As TableLayout
        Dim table As New TableLayout With {.Name = name, .Description = name & " table"}
        table.Properties.Add("IgnoreTable", New PropertyValue("False", False))
        table.Properties.Add("IsView", New PropertyValue("False", False))
        table.Columns.AddRange(columns)
        Return table
    End Function

    Sub Main(ByVal args() As String)
        ' CreateDirectory also accepts a folder that already exists and returns its full path. If
        ' no argument is given, args(0) throws IndexOutOfRangeException.
        Dim folder As String = Directory.CreateDirectory(args(0)).FullName

        Dim db As New Database With {.DataSourceName = "localhost"}
        ' The dictionary key repeats the table name, and Add throws on a duplicate key.
        db.TableLayouts.Add("Customer", NewTable("Customer", NewColumn("Id", "Integer", True, "NO"), NewColumn("Name", "String", False, "NO"), NewColumn("Age", "Integer", False, "YES")))
        db.TableLayouts.Add("Invoice", NewTable("Invoice", NewColumn("Number", "Integer", True, "NO"), NewColumn("Total", "Decimal", False, "NO"), NewColumn("PaidOn", "Date", False, "YES")))
        Dim server As New DatabaseServer With {.Name = "example"}
        server.Databases.Add("Shop", db)

        Dim section As New SectionTemplate With {.Description = "Properties"}
        ' The conditional expression appends "?" only for nullable fields, so Age becomes
        ' "Integer?" while Id and Name get nothing.
        section.DataTypes.Add(New DataTypeTemplate With {.Description = "Field", .Level = 1, .Type = "Any Data Type", .FieldType = "All fields",
                                                         .Template = "    Public Property <#FieldName#> As <#NETDataType#><#ISNULLABLE\|\?\|\#>" & vbLf})
        ' This level-2 entry is written in addition to the level-1 property line, for key fields
        ' only.
        section.DataTypes.Add(New DataTypeTemplate With {.Description = "Key", .Level = 2, .Type = "Any Data Type", .FieldType = "Primary keys only",
                                                         .Template = "    ' <#FieldName#> is the key" & vbLf})
        ' columns(...) is the Python function defined by ScriptLogic below, called with the
        ' table's field count.
        Dim main As New MainLevelTemplate With {.PrefixTemplate = "' Generated on <#ShortDate#>" & vbLf & "Public Class <#TableName#>" & vbLf,
                                                .PostFixTemplate = "    Public Sub New(<#AllFields#>)" & vbLf & "    End Sub" & vbLf & "End Class ' <#columns(FieldCount)#>" & vbLf}
        main.Sections.Add(section)
        Dim layout As New LayoutTemplate
        layout.MainLevels.Add(main)

        Dim parameters As New GenerateParameters
        parameters.Values("OutputLanguage") = "VB"
        parameters.Values("OutputDirectory") = folder
        parameters.Values("OutputFile") = "<#TableName#>.vb"
        parameters.Values("DatabaseName") = "Shop"
        ' Both paths are stored in the parameters, so LoadTemplate and LoadDatabaseStructure can
        ' later be called without arguments.
        parameters.Values("TemplateFile") = Path.Combine(folder, "layout.bin")
        parameters.Values("DatabaseFile") = Path.Combine(folder, "database.bin")
        ' All three objects must be on disk before the generator runs, because it reads them back
        ' from these files.
        Utils.SaveFile(parameters.Values("TemplateFile"), layout)
        Utils.SaveFile(parameters.Values("DatabaseFile"), server)
        Utils.SaveFile(Path.Combine(folder, "parameters.bin"), parameters)

        Dim generator As New GenerateCode
        ' Parameters are loaded first, since the argument-free loads that follow have only the
        ' paths saved in them to go on.
        generator.LoadGenerateProperties(Path.Combine(folder, "parameters.bin"))
        generator.LoadTemplate()
        generator.LoadDatabaseStructure()
        ' ScriptLogic is set after loading and before GenerateOutput, and supplies the Python
        ' functions that the templates call.
        generator.ScriptLogic = "def columns(count):" & vbLf & "    return count + ' columns'"
        generator.GenerateOutput()

        ' OutputFile is "<#TableName#>.vb", so the list shows Customer.vb and Invoice.vb.
        For Each written In Directory.GetFiles(folder, "*.vb")
            Console.WriteLine(written)
        Next
    End Sub

End Module
