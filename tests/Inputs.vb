' Builds the inputs that a caller saves, saves them with Utils.SaveFile and generates through GenerateCode.
Module Inputs

    ''' <summary>
    ''' Unlike the example program's column, ISIDENTITY is "NO" even for key columns. isKey defaults
    ''' to False and nullable to "NO".
    ''' </summary>
    Function NewColumn(ByVal name As String, ByVal netType As String, Optional ByVal isKey As Boolean = False, Optional ByVal nullable As String = "NO") As Column
        Dim col As New Column With {.Name = name, .IsKey = isKey, .BaseDataType = netType, .GenericType = netType}
        col.Values.Add("NETDataType", New PropertyValue(netType, False))
        col.Values.Add("IS_NULLABLE", New PropertyValue(nullable, False))
        col.Values.Add("ISIDENTITY", New PropertyValue("NO", False))
        col.Values.Add("IsAssociation", New PropertyValue("False", False))
        Return col
    End Function

    ''' <summary>
    ''' The description is "&lt;name&gt; rows". Both flags start as "False", so a test sets
    ''' IgnoreTable's value to "True" to mark a table as skipped.
    ''' </summary>
    Function NewTable(ByVal name As String, ByVal ParamArray columns() As Column) As TableLayout
        Dim table As New TableLayout With {.Name = name, .Description = name & " rows"}
        table.Properties.Add("IgnoreTable", New PropertyValue("False", False))
        table.Properties.Add("IsView", New PropertyValue("False", False))
        table.Columns.AddRange(columns)
        Return table
    End Function

    ''' <summary>
    ''' Sections are added in the order given, which is the order the expected outputs assume.
    ''' </summary>
    Function NewMain(ByVal prefix As String, ByVal postfix As String, ByVal ParamArray sections() As SectionTemplate) As MainLevelTemplate
        Dim main As New MainLevelTemplate With {.PrefixTemplate = prefix, .PostFixTemplate = postfix}
        main.Sections.AddRange(sections)
        Return main
    End Function

    ''' <summary>
    ''' A random name under the temp folder gives each call its own new folder, so runs of different
    ''' tests don't share output files.
    ''' </summary>
    Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
    End Function

    Function Section(ByVal description As String, ByVal ParamArray entries() As DataTypeTemplate) As SectionTemplate
        Dim sg As New SectionTemplate With {.Description = description}
        sg.DataTypes.AddRange(entries)
        Return sg
    End Function

    ''' <summary>
    ''' Every condition uses the operator text "Equals (=)"; only the property and the value vary.
    ''' </summary>
    Function Cond(ByVal compProperty As String, ByVal compValue As String) As Condition
        Return New Condition With {.CompProperty = compProperty, .CompOperator = "Equals (=)", .CompValue = compValue}
    End Function

    ' Saves the three files into a new folder, generates with the given "Key=Value" parameters and
    ' returns the folder. The layout holds the given main levels.
    Function Generate(ByVal main As MainLevelTemplate, ByVal tables() As TableLayout, ByVal scriptLogic As String, ByVal ParamArray parameterValues() As String) As String
        ' Wraps the single main level in an array for the overload below.
        Return Generate({main}, tables, scriptLogic, parameterValues)
    End Function

    Function Generate(ByVal mains() As MainLevelTemplate, ByVal tables() As TableLayout, ByVal scriptLogic As String, ByVal ParamArray parameterValues() As String) As String
        Dim folder As String = NewFolder()
        ' "srv" and "ds" are the names that templates see as ServerName and DataSourceName.
        Dim server As New DatabaseServer With {.Name = "srv"}
        Dim db As New Database With {.DataSourceName = "ds"}
        For Each table In tables
            ' Tables are keyed by name, so two tables with the same name make Add throw.
            db.TableLayouts.Add(table.Name, table)
        Next
        server.Databases.Add("Shop", db)
        Dim layout As New LayoutTemplate
        layout.MainLevels.AddRange(mains)
        Dim parameters As New GenerateParameters
        parameters.Values("OutputDirectory") = folder
        ' Defaults are set first, so a later "OutputFile=..." pair overrides them.
        parameters.Values("OutputFile") = "<#TableName#>.txt"
        parameters.Values("DatabaseName") = "Shop"
        parameters.Values("TemplateFile") = Path.Combine(folder, "layout.bin")
        parameters.Values("DatabaseFile") = Path.Combine(folder, "db.bin")
        For Each pair In parameterValues
            ' Splits at the first "=": the key is the text before it and the value is everything
            ' after, so "CheckedItems=Invoice|Audit|" keeps its pipes. A pair with no "=" gets the
            ' whole string as both key and value.
            parameters.Values(pair.Split("="c)(0)) = pair.Substring(pair.IndexOf("="c) + 1)
        Next
        ' Paths are read back from Values, so the files land where the argument-free loads below
        ' look for them.
        Utils.SaveFile(parameters.Values("TemplateFile"), layout)
        Utils.SaveFile(parameters.Values("DatabaseFile"), server)
        Utils.SaveFile(Path.Combine(folder, "parameters.bin"), parameters)

        Dim generator As New GenerateCode
        ' Parameters are loaded first, then the template and database through the paths saved in
        ' them. ScriptLogic must be set before GenerateOutput, and "" means no functions are
        ' defined.
        generator.LoadGenerateProperties(Path.Combine(folder, "parameters.bin"))
        generator.LoadTemplate()
        generator.LoadDatabaseStructure()
        generator.ScriptLogic = scriptLogic
        generator.GenerateOutput()
        Return folder
    End Function

    ''' <summary>
    ''' Reads the whole generated file, so tests compare exact text, including newlines.
    ''' </summary>
    Function Output(ByVal folder As String, ByVal fileName As String) As String
        Return File.ReadAllText(Path.Combine(folder, fileName))
    End Function

End Module
