' Generates source text from a serialized layout template and a serialized database description,
' using an IronPython engine whose globals hold the generation parameters, table properties and
' column values. GenerateOutput sets up the engine and, for each main level of the template, calls
' BuildTableOutput for every selected table. BuildTableOutput fills the globals, emits the level's
' prefix, sections and postfix, and writes one file per table unless everything goes to a single
' file written at the end. Section detail text comes from ProcessColTemplate, which picks a
' column's template by data-type level, and every template passes through ProcessExpressions and
' EvalFunctions, which evaluate <# #> expressions. The loaders, or the GenerateParameters
' property, must run before GenerateOutput, and fields shared across these calls hold the current
' main level, the last-field markers and the ordinal counters.
Imports IronPython.Hosting
Public Class GenerateCode

    Public Values As New Dictionary(Of String, String)
    Dim currentSection As String
    Dim layout As LayoutTemplate
    Dim tableLayout As TableLayout
    Dim outputText As String
    ''' <summary>
    ''' Also serves as GenerateOutput's loop variable, so BuildTableOutput reads the main level
    ''' currently being processed from here.
    ''' </summary>
    Dim mainLevel As MainLevelTemplate
    Dim dbServer As DatabaseServer
    ''' <summary>
    ''' Parameter set that supplies file names, the database name, the output language and the table
    ''' selection, plus values copied into the engine as globals. LoadGenerateProperties and the
    ''' GenerateParameters setter replace it as a whole.
    ''' </summary>
    Dim generateProperties As New GenerateParameters
    Dim outputLanguage As String
    ''' <summary>
    ''' True while the column being emitted is the last one the current detail rule matches. The REP
    ''' function drops its text then, so separators stop after the final field.
    ''' </summary>
    Dim lastField As Boolean
    ''' <summary>
    ''' Hold the last key column and the last column that produces output in the current section.
    ''' BuildTableOutput sets them from all columns, and each section's first pass refines them.
    ''' </summary>
    Dim lastKey As String
    Dim lastNonKey As String
    ''' <summary>
    ''' Column counter exposed to templates as Ordinal, and match counter exposed as OrdinalMatched.
    ''' Both are reset before and after each section pass, OrdinalMatched to -1 so the first match
    ''' is 0.
    ''' </summary>
    Dim ordinalAll As Integer = 0
    Dim ordinalMatched As Integer = 0
    ''' <summary>
    ''' Description of the data-type rule being tried. It is used, with currentSection, only in
    ''' error messages.
    ''' </summary>
    Dim templateLevel As String
    Dim levelCondition As String
    Dim engine As PythonEngine
    Dim buildSingleFile As Boolean
    Dim rootPostTemplate As String
    ''' <summary>
    ''' When set, the main level's prefix is emitted only for the first table of each main level,
    ''' and its postfix once at the end of a single file. tableBuildCount counts the tables built in
    ''' the current main level.
    ''' </summary>
    Dim buildRootOnce As Boolean
    Dim tableBuildCount As Integer
    ''' <summary>
    ''' The expression markers must be the same length, because ProcessExpressions tests both with
    ''' LeftSearch's length. The placeholder expansion also strips exactly two characters per
    ''' marker.
    ''' </summary>
    Public LeftSearch As String = "<#"
    Public RightSearch As String = "#>"
    ''' <summary>
    ''' Separates the condition, true text and false text inside an expression, and its length
    ''' enters every offset EvalFunctions computes.
    ''' </summary>
    Public funcSeperator As String = "\|\"
    ''' <summary>
    ''' Python source run once at the start of GenerateOutput, before any global is assigned, so its
    ''' top-level code cannot read the globals set later.
    ''' </summary>
    Public Property ScriptLogic As String

    ''' <summary>
    ''' With no name given, the path comes from the TemplateFile parameter, so the parameters must
    ''' be loaded first. A load or cast failure is rethrown as CodeGenException carrying the file
    ''' name.
    ''' </summary>
    Public Sub LoadTemplate(Optional ByVal fileName As String = "")
        If fileName = "" Then fileName = generateProperties.Values("TemplateFile")
        Try
            layout = CType(Utils.LoadSerializedFile(fileName), LayoutTemplate)
        Catch ex As Exception
            Throw New CodeGenException("Error loading template " & fileName, ex)
        End Try

    End Sub

    ''' <summary>
    ''' Defaults to the DatabaseFile parameter and wraps failures the same way LoadTemplate does,
    ''' after tagging the inner exception's Source.
    ''' </summary>
    Public Sub LoadDatabaseStructure(Optional ByVal fileName As String = "")
        If fileName = "" Then fileName = generateProperties.Values("DatabaseFile")
        Try
            dbServer = CType(Utils.LoadSerializedFile(fileName), DatabaseServer)
        Catch ex As Exception
            ex.Source = "LoadDatabaseStructure"
            Throw New CodeGenException("Error loading database structure " & fileName, ex)
        End Try
    End Sub

    Public Event ErrorOccurredEvent As ErrorOccurredEventHandler

    ''' <summary>
    ''' Replaces the whole parameter set, which drops any earlier ModifyProperty changes.
    ''' </summary>
    Public Sub LoadGenerateProperties(ByVal fileName As String)
        Try
            generateProperties = CType(Utils.LoadSerializedFile(fileName), GenerateParameters)
        Catch ex As Exception
            Dim ex2 As New CodeGenException("Error loading properties " & fileName, ex)
            ex2.Source = "LoadGenerateProperties"
            Throw ex2
        End Try
    End Sub

    ''' <summary>
    ''' Inserts or overwrites a parameter, so neither a missing key nor an existing key fails. Later
    ''' BuildTableOutput calls copy the value into the engine.
    ''' </summary>
    Public Sub ModifyProperty(ByVal valKey As String, ByVal newVal As Object)
        If generateProperties.Values.ContainsKey(valKey) Then
            generateProperties.Values(valKey) = newVal
        Else
            generateProperties.Values.Add(valKey, newVal)
        End If
    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string. A string updates the existing entry's Value in place or
    ''' adds PropertyValue(value, False), and any other value must itself be a PropertyValue, which
    ''' replaces or adds the entry. Example: adding "3" under Ordinal creates PropertyValue("3",
    ''' False), and a second call with "4" changes only its Value.
    ''' </summary>
    Public Sub AddUpdateDictionary(ByVal dict As Dictionary(Of String, PropertyValue), ByVal key As String, ByVal value As Object)
        If value Is Nothing Then value = ""
        If dict.ContainsKey(key) Then
            If value.GetType.Name = "String" Then
                dict(key).Value = CStr(value)
            Else
                dict(key) = CType(value, PropertyValue)
            End If
        Else
            If value.GetType.Name = "String" Then
                dict.Add(key, New PropertyValue(CStr(value), False))
            Else
                dict.Add(key, CType(value, PropertyValue))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one entry of a parameter-style list, with a trailing comma that BuildTableOutput
    ''' trims. VB gives "Id AS Integer,"; any other language maps the type first and gives "int
    ''' Id,".
    ''' </summary>
    Public Function BuildVariable(ByVal buildLanguage As String, ByVal variableName As String, ByVal dataType As String) As String
        If buildLanguage = "VB" Then
            Return variableName & " AS " & dataType & ","
        End If
        dataType = GetNETType(buildLanguage, dataType)
        Return dataType & " " & variableName & ","
    End Function

    ''' <summary>
    ''' Only a language string of exactly VB keeps the VB type names. Every other language maps
    ''' Boolean, Integer, Single, String and Date to bool, int, float, string and DateTime, and
    ''' passes any other name through, so Decimal stays Decimal.
    ''' </summary>
    Public Function GetNETType(ByVal buildLanguage As String, ByVal dataType As String) As String
        If buildLanguage = "VB" Then
            Return dataType
        Else

            Select Case dataType
                Case "Boolean"
                    dataType = "bool"
                Case "Integer"
                    dataType = "int"
                Case "Single"
                    dataType = "float"
                Case "Single"
                    dataType = "float"
                Case "String"
                    dataType = "string"
                Case "Date"
                    dataType = "DateTime"
            End Select
        End If

        Return dataType
    End Function

    ''' <summary>
    ''' Requires the template, database structure, parameters and ScriptLogic to be set. Each main
    ''' level is built either for every table that is neither ignored nor a view, or for the
    ''' pipe-separated CheckedItems list. Example: "Customer|Order|" builds Customer and Order and
    ''' skips the empty tail.
    ''' </summary>
    Public Sub GenerateOutput()

        engine = New PythonEngine()
        engine.Import("Site")
        engine.Execute(ScriptLogic)
        ' The database named by DatabaseName must exist in the loaded server description.
        ' Appending an empty string turns a missing data source or connection string into empty
        ' text.
        engine.Globals("DataSourceName") = dbServer.Databases(generateProperties.Values("DatabaseName")).DataSourceName & ""
        engine.Globals("DBConnectionString") = dbServer.Databases(generateProperties.Values("DatabaseName")).ConnectionString & ""
        engine.Globals("ServerName") = dbServer.Name
        engine.Globals("ServerUserName") = dbServer.UserName
        engine.Globals("ServerPassword") = dbServer.Password
        outputLanguage = generateProperties.Values("OutputLanguage")
        buildSingleFile = generateProperties.Values("BuildSingleFile")
        buildRootOnce = generateProperties.Values("BuildRootOnce")
        tableBuildCount = 0
        outputText = ""

        For Each mainLevel In layout.MainLevels

            ' Reset for each main level, so that under BuildRootOnce each level's prefix is
            ' emitted again for its first table.
            tableBuildCount = 0
            If generateProperties.Values("Process") = "All Tables" Then
                For Each table In dbServer.Databases(generateProperties.Values("DatabaseName")).TableLayouts
                    ' Both table properties are compared as the exact text False.
                    If table.Value.Properties("IgnoreTable").Value = "False" And table.Value.Properties("IsView").Value = "False" Then
                        BuildTableOutput(table.Key)
                    End If
                Next
            Else
                Dim tableSplit() As String = generateProperties.Values("CheckedItems").Split("|"c)
                For Each checkItem In tableSplit
                    If checkItem <> "" Then BuildTableOutput(checkItem)
                Next
            End If
        Next
        ' In single-file mode, all tables of all main levels accumulate in outputText and are
        ' written once, overwriting any existing file. The write uses the directory and OutputFile
        ' value from the last table built, and under BuildRootOnce the last postfix computed is
        ' appended first.
        If buildSingleFile = True Then
            If buildRootOnce = True Then
                outputText = outputText & rootPostTemplate
            End If
            My.Computer.FileSystem.WriteAllText(outputDirectory & engine.Globals("OutputFile").ToString, outputText, False)
        End If
    End Sub
    ''' <summary>
    ''' Set for each table by BuildTableOutput and always ending in a backslash. GenerateOutput
    ''' reuses the last value for the single-file write.
    ''' </summary>
    Dim outputDirectory As String

    ''' <summary>
    ''' Publishes everything templates may read for one table, then emits the current main level's
    ''' prefix, each passing section and the postfix into outputText. Each section runs over the
    ''' columns twice. A silent first pass lets ProcessColTemplate record the last key and the last
    ''' output column, and the emitting pass then uses lastField to suppress trailing separators.
    ''' </summary>
    Public Sub BuildTableOutput(ByVal tableName As String)

        Dim allFields As String = String.Empty
        Dim allFieldsNoKeys As String = String.Empty
        Dim allKeys As String = String.Empty
        Dim NETDataType As String
        Dim runPrefix As Boolean = True

        tableLayout = dbServer.Databases(generateProperties.Values("DatabaseName")).TableLayouts(tableName)
        Dim fieldValues As New Dictionary(Of String, String)
        ' Raw parameter values go in first, and those containing placeholders are replaced by
        ' their expanded text further down.
        For Each engItem In generateProperties.Values
            engine.Globals(engItem.Key) = engItem.Value
        Next

        engine.Globals("TableName") = tableLayout.Name
        engine.Globals("TableDescription") = tableLayout.Description
        For Each prop In tableLayout.Properties
            engine.Globals(prop.Key) = prop.Value.Value
        Next

        For Each field In tableLayout.Columns
            If field.Ignore = False Then
                ' Saves the original type once, before it is overwritten in place below, so a later
                ' main level or run converts from the original.
                If Not field.Values.ContainsKey("ProperNETDataType") Then AddUpdateDictionary(field.Values, "ProperNETDataType", field.Values("NETDataType").Value)
                AddUpdateDictionary(field.Values, "BaseDataType", field.BaseDataType)
                AddUpdateDictionary(field.Values, "GenericType", field.GenericType)
                ' Converting from the saved original keeps repeated runs consistent: a C# pass
                ' turns Integer into int, while Integer is still there for the next call.
                NETDataType = GetNETType(outputLanguage, field.Values("ProperNETDataType").Value)
                field.Values("NETDataType").Value = NETDataType
                ' Example in VB with key Id Integer and field Name String: once trailing commas
                ' are trimmed, AllFields is Id AS Integer,Name AS String, AllKeys is Id AS Integer
                ' and AllFieldsNoKeys is Name AS String.
                allFields = allFields & BuildVariable(outputLanguage, field.Name, NETDataType)
                If field.IsKey = False Then
                    allFieldsNoKeys = allFieldsNoKeys & BuildVariable(outputLanguage, field.Name, NETDataType)
                End If

                If field.IsKey = True Then
                    allKeys = allKeys & BuildVariable(outputLanguage, field.Name, NETDataType)
                End If
            End If
        Next
        allFields = allFields.TrimEnd(",")
        allKeys = allKeys.TrimEnd(",")
        allFieldsNoKeys = allFieldsNoKeys.TrimEnd(",")
        engine.Globals("AllFieldsNoKeys") = allFieldsNoKeys
        engine.Globals("AllFields") = allFields
        engine.Globals("AllKeys") = allKeys
        engine.Globals("LongDate") = Now().ToLongDateString
        engine.Globals("ShortDate") = Now().ToShortDateString
        engine.Globals("LongTime") = Now().ToLongTimeString
        engine.Globals("ShortTime") = Now().ToShortTimeString
        ' FieldCount counts every column, including ignored ones that are absent from AllFields.
        engine.Globals("FieldCount") = tableLayout.Columns.Count.ToString

        ' In single-file mode the text keeps accumulating across tables instead of starting over.
        If buildSingleFile = False Then
            outputText = ""
        End If
        ' Expands <#name#> placeholders in parameter values by evaluating each name in Python; the
        ' pattern accepts only word characters. Example: OutputFile <#TableName#>.cs for table
        ' Customer becomes Customer.cs. The global is rewritten only when a placeholder is found.
        ' A value that names another parameter gets that parameter's expanded text only if it was
        ' expanded earlier in this loop.
        For Each c In generateProperties.Values
            If c.Value Is Nothing = False Then
                Dim expandedValue As String = c.Value
                For Each match As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(c.Value, LeftSearch & "\w*" & RightSearch)
                    Dim placeholder As String = match.ToString
                    placeholder = placeholder.Substring(2, placeholder.Length - 4)
                    placeholder = engine.Evaluate(placeholder).ToString
                    expandedValue = expandedValue.Replace(match.ToString, placeholder)
                    engine.Globals(c.Key) = expandedValue
                Next
            End If
        Next
        ' OutputDirectory must be available as a global. A missing trailing backslash is added, so
        ' out becomes out\ before the file name is appended.
        outputDirectory = engine.Globals("OutputDirectory").ToString
        If outputDirectory.TrimEnd.EndsWith("\") = False Then
            outputDirectory = outputDirectory & "\"
        End If
        ' The prefix is emitted for every table, unless BuildRootOnce is set, in which case only
        ' the first table of the current main level gets it.
        If (buildRootOnce = True And tableBuildCount = 0) Or buildRootOnce = False Then
            outputText = outputText & ProcessTemplate(mainLevel.PrefixTemplate)
        End If
        ' Defaults for the section passes: the last key column and the very last column, ignored
        ' ones included. A section's first pass overwrites them with the columns its level-one
        ' rule actually matches.
        For Each fld In tableLayout.Columns
            If fld.IsKey Then
                lastKey = fld.Name
            End If
            lastNonKey = fld.Name
        Next
        For Each sg In mainLevel.Sections
            Dim newColText As String
            ' A section whose conditions fail against the table properties contributes nothing,
            ' not even its prefix or postfix.
            If EvalSectionCondition(sg, tableLayout) Then
                outputText = outputText & ProcessTemplate(sg.PrefixTemplate)
                lastField = False
                ordinalAll = 0
                ordinalMatched = -1
                Dim firstRun As Boolean = True
                Dim doWhile As Boolean = True

                currentSection = ""
                ' Runs exactly twice, because doWhile takes firstRun's value and firstRun is False
                ' after the first pass.
                While doWhile
                    For Each col In tableLayout.Columns

                        If col.Ignore = False Then
                            ' Column values are copied before the entries below are refreshed, so
                            ' the explicit assignments that follow decide what templates see under
                            ' those names.
                            For Each colval In col.Values
                                engine.Globals(colval.Key) = colval.Value.Value
                            Next
                            ' The stored copies hold ConvBool text, such as true for C# and True
                            ' otherwise, for use in template text, while the globals below hold
                            ' real Booleans for conditions and scripts. Each column must already
                            ' carry IS_NULLABLE, ISIDENTITY and IsAssociation values.
                            AddUpdateDictionary(col.Values, "Ordinal", ordinalAll.ToString)
                            AddUpdateDictionary(col.Values, "IsPrimaryKey", ConvBool(col.IsKey.ToString, outputLanguage))
                            AddUpdateDictionary(col.Values, "IsForeignKey", ConvBool(col.IsForeignKey.ToString, outputLanguage))
                            AddUpdateDictionary(col.Values, "IsVirtualField", ConvBool(col.IsVirtualField.ToString, outputLanguage))
                            AddUpdateDictionary(col.Values, "IS_NULLABLE", ConvBool(col.Values("IS_NULLABLE").Value, outputLanguage))
                            AddUpdateDictionary(col.Values, "ISIDENTITY", ConvBool(col.Values("ISIDENTITY").Value, outputLanguage))

                            engine.Globals("Ordinal") = ordinalAll
                            engine.Globals("lastField") = lastField
                            engine.Globals("IsPrimaryKey") = col.IsKey
                            engine.Globals("IsForeignKey") = col.IsForeignKey
                            engine.Globals("IsVirtualField") = col.IsVirtualField
                            engine.Globals("IS_NULLABLE") = CBool(ConvBool(col.Values("IS_NULLABLE").Value, outputLanguage))
                            engine.Globals("ISIDENTITY") = CBool(ConvBool(col.Values("ISIDENTITY").Value, outputLanguage))
                            engine.Globals("IsAssociation") = CBool(ConvBool(col.Values("IsAssociation").Value, outputLanguage))
                            engine.Globals("Ignore") = col.Ignore
                            engine.Globals("NativeFieldType") = col.NativeFieldType

                            ' On the first pass the returned text is empty and discarded, and
                            ' Ordinal does not advance. On the second pass Ordinal steps once per
                            ' non-ignored column, whether or not that column produced text, plus
                            ' any extra steps a matched rule requests.
                            newColText = ProcessColTemplate(sg, col, firstRun)
                            If firstRun = False Then
                                outputText = outputText & newColText
                                ordinalAll = ordinalAll + 1
                            End If

                        End If
                    Next
                    doWhile = firstRun
                    firstRun = False
                    lastField = False
                    ordinalAll = 0
                    ordinalMatched = -1
                End While
                outputText = outputText & ProcessTemplate(sg.PostFixTemplate)
            End If
        Next
        ' The postfix is rendered for every table, but under BuildRootOnce only the value from the
        ' last table survives for GenerateOutput to append.
        rootPostTemplate = ProcessTemplate(mainLevel.PostFixTemplate)
        If buildRootOnce = False Then
            outputText = outputText & rootPostTemplate
        End If

        ' Counts the tables built in this main level, which limits the prefix under BuildRootOnce.
        tableBuildCount += 1
        Try
            ' Each table gets its own file, named by the expanded OutputFile global, and an
            ' existing file is overwritten.
            If buildSingleFile = False Then
                My.Computer.FileSystem.WriteAllText(outputDirectory & engine.Globals("OutputFile").ToString, outputText, False)
            End If
        Catch ex As Exception
            Dim ex2 As New CodeGenException("Error writing file " & outputDirectory & generateProperties.Values("OutputFile"), ex)
            ex2.Source = "GenerateOutput"
            Throw ex2
        End Try

    End Sub

    ''' <summary>
    ''' A section passes when it has no conditions or when every Equals condition matches the named
    ''' table property exactly, case included. The first mismatch, or a condition with an empty
    ''' comparison value, fails it.
    ''' </summary>
    Public Function EvalSectionCondition(ByVal sectionTemplate As SectionTemplate, ByVal tableLayout As TableLayout) As Boolean
        Dim sectionPass As Boolean = True

        If (Not sectionTemplate.Conditions Is Nothing) AndAlso sectionTemplate.Conditions.Count > 0 Then
            Dim compValue As String
            Dim singleCond As Condition
            Dim compProp As String
            For Each singleCond In sectionTemplate.Conditions
                compValue = tableLayout.Properties(singleCond.CompProperty).Value
                compProp = singleCond.CompOperator
                If compProp = "Equals (=)" Then
                    If Not String.IsNullOrEmpty(singleCond.CompValue) AndAlso compValue = singleCond.CompValue Then
                        sectionPass = True
                    Else
                        sectionPass = False
                        Exit For
                    End If
                ElseIf compProp = "Property Exists" Then
                End If
            Next
        End If
        Return sectionPass
    End Function

    ''' <summary>
    ''' Any case of YES, TRUE or 1, with surrounding spaces ignored, becomes True, and anything else
    ''' becomes False; the result is lowercased for C#. Example: " yes " gives True, or true when
    ''' the language is C#.
    ''' </summary>
    Public Function ConvBool(ByVal value As String, ByVal language As String) As String
        value = Trim(value.ToUpper)
        If value = "YES" Or value = "TRUE" Or value = "1" Then
            value = "True"
        ElseIf value = "NO" Or value = "FALSE" Or value = "0" Then
            value = "False"
        Else
            value = "False"
        End If
        If language = "C#" Then
            value = value.ToLower
        End If
        Return value
    End Function

    ''' <summary>
    ''' Prefix and postfix templates have no current column, so they are expanded against a new
    ''' Column, and their expressions read the engine globals as the preceding steps left them.
    ''' </summary>
    Public Function ProcessTemplate(ByVal templateText As String) As String
        Return ReplaceFunctions(templateText, New Column)
    End Function

    ''' <summary>
    ''' At level 1, the first rule whose data type, field-type filter, conditions and optional
    ''' script all pass supplies the template. The search then repeats at level 2 and higher until a
    ''' level has no passing rule, each match adding its expanded text. On the first pass it stops
    ''' after level 1, returns nothing and records the column as lastNonKey, or also as lastKey for
    ''' a key, when the match has a template. A section with no rules emits its Detail.
    ''' </summary>
    Public Function ProcessColTemplate(ByVal templateSection As SectionTemplate, ByVal col As Column, ByVal firstRun As Boolean) As String
        Dim result As String = ""
        Dim colText As String

        Dim runDetail As Boolean
        Dim genericType As String = col.GenericType

        currentSection = templateSection.Description

        ' Flags the final output column before any rule is tried; a matching rule below recomputes
        ' the flag.
        If lastNonKey = col.Name Then
            lastField = True
            engine.Globals("lastField") = lastField
        End If

        Dim level As Integer = 1
        Dim firstLoop As Boolean = True
        Dim condVal As String
        Dim compProp As String
        While firstLoop
            colText = ""
            firstLoop = False
            If templateSection.DataTypes.Count > 0 Then
                For Each dt In templateSection.DataTypes
                    templateLevel = dt.Description
                    If dt.Level = level Then
                        colText = String.Empty
                        runDetail = False
                        ' A rule is selected either by the exact generic type or by a broad
                        ' category of the column's base type, and Any Data Type accepts every
                        ' column.
                        If dt.Type = genericType Then
                            runDetail = True
                        ElseIf dt.Type = "String Types" And col.BaseDataType = "String" Then
                            runDetail = True
                        ElseIf dt.Type = "Integer Types" And col.BaseDataType = "Integer" Then
                            runDetail = True
                        ElseIf dt.Type = "Decimal Type" And col.BaseDataType = "Double" Then
                            runDetail = True
                        ElseIf dt.Type = "Date Types" And col.BaseDataType = "Date" Then
                            runDetail = True
                        ElseIf dt.Type = "Currency Types" And col.BaseDataType = "Currency" Then
                            runDetail = True
                        ElseIf dt.Type = "Any Data Type" Then
                            runDetail = True
                        End If

                        If runDetail = True Then
                            lastField = False
                            If lastNonKey = col.Name Then
                                lastField = True
                            End If
                            ' The field-type filter can only veto a type match. For Primary keys
                            ' only, the last field is judged against lastKey, so separators end at
                            ' the final key.
                            If dt.FieldType = "All fields" Then
                                runDetail = True
                            ElseIf dt.FieldType = "All fields except primary keys" Then
                                If col.IsKey = True Then runDetail = False
                            ElseIf dt.FieldType = "Primary keys only" Then
                                If col.IsKey = False Then runDetail = False
                                If col.Name = lastKey Then
                                    lastField = True
                                Else
                                    lastField = False
                                End If
                            ElseIf dt.FieldType = "Foreign keys only" Then
                                If col.IsForeignKey = False Then runDetail = False
                            ElseIf dt.FieldType = "Associations" Then
                                If col.Values("IsAssociation").Value <> "True" Then runDetail = False
                            ElseIf dt.FieldType = "Virtual Fields" Then
                                If col.IsVirtualField = False Then runDetail = False
                            End If
                        End If
                        engine.Globals("lastField") = lastField
                        ' Conditions compare engine globals without regard to case, and an empty
                        ' comparison value never matches. With OrField, the first match accepts
                        ' and stops the loop; otherwise the first mismatch rejects. A name missing
                        ' from the globals raises CodeGenException naming the column and section.
                        If runDetail = True And dt.Conditions IsNot Nothing AndAlso dt.Conditions.Count > 0 Then
                            For Each singleCond In dt.Conditions
                                Try
                                    condVal = engine.Globals(singleCond.CompProperty).ToString
                                Catch ex As Exception
                                    Throw New CodeGenException("Error looking up field value  " & singleCond.CompProperty & " in condition " & col.Name & " in template " & templateSection.Description, ex)
                                End Try
                                compProp = singleCond.CompOperator
                                If compProp = "Equals (=)" Then
                                    If Not String.IsNullOrEmpty(singleCond.CompValue) AndAlso StrComp(condVal, singleCond.CompValue, CompareMethod.Text) = 0 Then
                                        runDetail = True
                                        If dt.OrField Then Exit For
                                    Else
                                        runDetail = False
                                        If dt.OrField = False Then Exit For
                                    End If

                                ElseIf compProp = "Property Exists" Then
                                End If
                            Next
                            ' This extra Ordinal step applies only to rules with conditions, and
                            ' it is taken before the script check, so it still counts if the
                            ' script then rejects the rule.
                            If runDetail = True And dt.PropertyOperator <> "" Then
                                If dt.PropertyOperator = "Increase Column Ordinal/Index" Then
                                    ordinalAll = ordinalAll + 1
                                End If
                            End If
                        End If
                        ' The rule's script is a Python expression whose result, converted to
                        ' Boolean, has the last word.
                        If runDetail = True And String.IsNullOrEmpty(dt.ScriptLogic) = False Then
                            runDetail = CBool(engine.Evaluate(dt.ScriptLogic))
                        End If
                        If runDetail Then
                            ' An EmptyField rule matches and advances the level without emitting
                            ' text, and it does not count as an output column for lastNonKey.
                            If dt.EmptyField Then
                                colText = ""
                            Else
                                colText = dt.Template
                            End If
                            level = level + 1
                            ' OrdinalMatched counts this pass's matches from 0, and is stored on
                            ' the column and as a global before the template is expanded.
                            ordinalMatched = ordinalMatched + 1
                            AddUpdateDictionary(col.Values, "OrdinalMatched", ordinalMatched.ToString)
                            engine.Globals("OrdinalMatched") = ordinalMatched
                            If firstRun = True And dt.EmptyField = False Then lastNonKey = col.Name
                            If firstRun = True And dt.EmptyField = False And col.IsKey = True Then lastKey = col.Name
                            firstLoop = True
                            Exit For
                        End If
                    End If
                Next
            Else
                colText = templateSection.Detail
            End If
            ' The first pass needs only the level-1 bookkeeping above.
            If firstRun Then Return ""
            If String.IsNullOrEmpty(colText) = False Then
                ' <#FieldName#> is replaced with the column name as plain text before the
                ' remaining expressions are evaluated.
                colText = colText.Replace(LeftSearch & "FieldName" & RightSearch, col.Name)
                result = result & ReplaceFunctions(colText, col)
            End If
        End While
        Return result
    End Function

    ''' <summary>
    ''' Plain characters are copied, and an opening marker starts a nested call on the rest of the
    ''' text. That call's output, up to its closing marker, becomes the expression handed to
    ''' EvalFunctions, so inner expressions are evaluated before outer ones. lastLength reports how
    ''' many characters a nested call consumed, counting both markers. Example: with a global Sep
    ''' holding a comma, &lt;#REP&lt;#Sep#&gt;#&gt; evaluates Sep first, then REP, which gives a
    ''' comma unless lastField is set.
    ''' </summary>
    Public Function ProcessExpressions(ByVal procString As String, ByRef lastLength As Integer, ByRef currentCol As Column) As String
        Dim processedText As String = ""
        Dim subLength As Integer
        Dim currentLength As Integer
        ' Stops once fewer characters than a marker's length remain, and the tail is appended
        ' after the loop.
        While currentLength + LeftSearch.Length <= procString.Length
            Try
                If procString.Substring(currentLength, LeftSearch.Length) = LeftSearch Then
                    Dim funcName As String = ProcessExpressions(procString.Substring(currentLength + LeftSearch.Length), subLength, currentCol)
                    processedText = processedText & EvalFunctions(funcName, currentCol)

                    currentLength = currentLength + subLength
                    ' Fewer than two characters left after the expression are returned at once as
                    ' plain text.
                    If currentLength + LeftSearch.Length > procString.Length Then
                        Return processedText & procString.Substring(currentLength)
                    End If
                ElseIf procString.Substring(currentLength, LeftSearch.Length) = RightSearch Then
                    ' Counts the characters consumed here, plus the opening marker the caller
                    ' skipped and this closing marker. For the text Sep#>#> this is 3 + 4 = 7.
                    lastLength = currentLength + (LeftSearch.Length * 2)
                    Return processedText
                Else
                    processedText = processedText & procString.Substring(currentLength, 1)
                    currentLength = currentLength + 1
                End If
            Catch ex As Exception
                ' Errors already wrapped by EvalFunctions or a deeper level carry an inner
                ' exception and pass through unchanged, so the context is added only once.
                If ex.InnerException Is Nothing = False Then
                    Throw ex
                Else
                    Throw New Exception("Error in ProcessExpressions in section" & currentSection & ", detail level " & templateLevel, ex)
                End If
            End Try
        End While
        ' With no closing marker, an inner call's expression runs to the end of the text.
        lastLength = procString.Length + LeftSearch.Length
        processedText = processedText & procString.Substring(currentLength)
        Return processedText
    End Function

    ''' <summary>
    ''' REP followed by text yields that text unless the current column is the last field, so
    ''' &lt;#REP, #&gt; puts ", " between fields only. ISNULLABLE\|\yes\|\no picks the first or
    ''' second part from the column's IS_NULLABLE value. Anything else is either a plain Python
    ''' expression returned as text, or cond\|\a\|\b, which evaluates cond and returns a or b;
    ''' without b, a false result gives empty text.
    ''' </summary>
    Public Function EvalFunctions(ByVal functionName As String, ByVal currentCol As Column) As String
        Dim funcResult As String
        Try
            If Left(functionName, 3).ToUpper = "REP" Then
                If lastField = False Then
                    funcResult = functionName.Substring(3)
                Else
                    funcResult = ""
                End If
            ElseIf Left(functionName, 10).ToUpper = "ISNULLABLE" Then
                Dim lastPart As Integer
                ' lastPart is the 0-based index of the second separator. Example: in
                ' ISNULLABLE\|\A\|\B it is 14, so a nullable column gives Substring(13, 1) = A and
                ' any other gives Substring(17) = B. Both parts are required.
                lastPart = InStr(10 + funcSeperator.Length, functionName, funcSeperator, CompareMethod.Binary) - 1
                If currentCol.Values("IS_NULLABLE").Value.ToUpper = "YES" Or currentCol.Values("IS_NULLABLE").Value.ToUpper = "TRUE" Then
                    funcResult = functionName.Substring(10 + funcSeperator.Length, lastPart - (10 + funcSeperator.Length))
                Else
                    funcResult = functionName.Substring(lastPart + funcSeperator.Length)
                End If
            Else
                Dim firstSep As Integer
                Dim funcValue As Object
                firstSep = InStr(functionName, funcSeperator, CompareMethod.Binary)
                If firstSep > 0 Then
                    ' InStr positions are 1-based, hence the minus one when slicing. Example:
                    ' x>1\|\A\|\B has firstSep 4, so x>1 is evaluated. secondSep is then 8, giving
                    ' A from Substring(6, 1) when true and B from Substring(10) when false.
                    funcValue = engine.Evaluate(functionName.Substring(0, firstSep - 1))
                    If CBool(funcValue) Then
                        Dim secondSep As Integer
                        secondSep = InStr(firstSep + funcSeperator.Length, functionName, funcSeperator, CompareMethod.Binary)
                        If secondSep > 0 Then
                            funcValue = functionName.Substring((firstSep + funcSeperator.Length) - 1, secondSep - (firstSep + funcSeperator.Length))
                        Else
                            funcValue = functionName.Substring((firstSep + funcSeperator.Length) - 1)
                        End If
                    Else
                        Dim secondSep As Integer
                        secondSep = InStr(firstSep + funcSeperator.Length, functionName, funcSeperator, CompareMethod.Binary)
                        If secondSep > 0 Then
                            funcValue = functionName.Substring((secondSep + funcSeperator.Length) - 1)
                        Else
                            funcValue = ""
                        End If
                    End If
                Else
                    funcValue = engine.Evaluate(functionName)
                End If
                funcResult = CStr(funcValue)
            End If
        Catch ex As Exception
            ' Wraps any failure with the section and detail level being processed plus the
            ' original message, and ProcessExpressions passes it on without wrapping it again.
            Throw New Exception("Error in EvalFunctions in section " & currentSection & ", detail level " & templateLevel & vbCrLf & ex.Message, ex)
        End Try
        Return funcResult
    End Function

    ''' <summary>
    ''' The top-level call discards the consumed length.
    ''' </summary>
    Public Function ReplaceFunctions(ByVal replaceTemplate As String, ByVal currentCol As Column) As String
        Return ProcessExpressions(replaceTemplate, 0, currentCol)
    End Function

    Public Delegate Sub ErrorOccurredEventHandler(ByVal sender As Object, ByVal e As EventErrorArgs)

    ''' <summary>
    ''' Gives direct access to the parameter set; assigning it replaces the set, just as
    ''' LoadGenerateProperties does.
    ''' </summary>
    Public Property GenerateParameters() As GenerateParameters
        Get
            Return generateProperties
        End Get
        Set(ByVal value As GenerateParameters)
            generateProperties = value
        End Set
    End Property
End Class
