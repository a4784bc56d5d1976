''' <summary>
''' Checks the template language through whole generation runs. It covers field and table
''' expressions, calls into script logic, conditional text, REP separators, and how sections and
''' data-type entries are chosen by level, type, key filter and conditions. It also covers type and
''' boolean conversion for the output language. Most tests compare one generated file with its exact
''' expected text.
''' </summary>
Public Class TemplateTests

    <Fact>
    Public Sub EvaluatesTemplateExpressions()
        ' The inner <#FieldName#> is replaced before twice() runs. "\|\" separates a condition's
        ' true text from its false text, and when the false text is missing nothing is written, so
        ' Name's pk slot is empty. len('Customer') gives 8.
        Dim detail As New SectionTemplate With {.Description = "fields",
            .Detail = "<#FieldName#>:<#twice('<#FieldName#>')#>:<#ISNULLABLE\|\null\|\set#>:<#IsPrimaryKey\|\key\|\field#>:<#IsPrimaryKey\|\pk#>:<#len('<#TableName#>')#><#REP,#>"}
        Dim folder As String = Generate(NewMain("", "", detail), {NewTable("Customer", NewColumn("Id", "Integer", True), NewColumn("Name", "String", False, "YES"))},
                                        "def twice(s):" & vbLf & "    return s + s")

        ' Traced per field: Id is key and not nullable, giving "set", "key" and "pk". Name is
        ' nullable and not a key, giving "null", "field" and an empty slot.
        Assert.Equal("Id:IdId:set:key:pk:8,Name:NameName:null:field::8", Output(folder, "Customer.txt"))
    End Sub

    <Fact>
    Public Sub RepStopsAtTheLastFieldThatAnEntryWrites()
        Dim main As MainLevelTemplate = NewMain("", "",
            Section("keys", New DataTypeTemplate With {.Level = 1, .Type = "Any Data Type", .FieldType = "Primary keys only", .Template = "<#FieldName#><#REP,#>"}),
            Section("others", New DataTypeTemplate With {.Level = 1, .Type = "Any Data Type", .FieldType = "All fields except primary keys", .Template = "|<#FieldName#><#REP,#>"}))
        Dim folder As String = Generate(main, {NewTable("T", NewColumn("Id", "Integer", True), NewColumn("Name", "String"), NewColumn("Code", "Integer", True), NewColumn("Age", "Integer"))}, "")

        ' REP adds its comma only when another field that the same entry writes follows. Id is
        ' followed by Code among the keys, and Name by Age among the others, so Code and Age end
        ' without one.
        Assert.Equal("Id,Code|Name,|Age", Output(folder, "T.txt"))
    End Sub

    <Fact>
    Public Sub ChoosesSectionsAndDataTypeEntriesByLevel()
        Dim customer As TableLayout = NewTable("Customer", NewColumn("Id", "Integer", True), NewColumn("Name", "String"), NewColumn("Age", "Integer"), NewColumn("Notes", "String"))
        ' With native type "text", wanted() returns False for Notes, so the String entry refuses
        ' it.
        customer.Columns(3).NativeFieldType = "text"
        customer.Properties.Add("Kind", New PropertyValue("Master", False))
        Dim invoice As TableLayout = NewTable("Invoice", NewColumn("Number", "Integer", True))
        invoice.Properties.Add("Kind", New PropertyValue("Detail", False))
        Dim masters As New SectionTemplate With {.Description = "masters", .PrefixTemplate = "master;"}
        masters.Conditions.Add(Cond("Kind", "Master"))
        Dim lowerCase As New SectionTemplate With {.Description = "lower", .PrefixTemplate = "lower;"}
        ' "master" differs from the stored "Master" only in case, and the expected output has no
        ' "lower;", so this section is not chosen.
        lowerCase.Conditions.Add(Cond("Kind", "master"))
        Dim columns As SectionTemplate = Section("columns",
            New DataTypeTemplate With {.Level = 1, .Type = "Integer Types", .FieldType = "Primary keys only", .Template = "key <#FieldName#>;"},
            New DataTypeTemplate With {.Level = 1, .Type = "String Types", .FieldType = "All fields except primary keys", .ScriptLogic = "wanted(NativeFieldType)", .Template = "text <#FieldName#>;"},
            New DataTypeTemplate With {.Level = 1, .Type = "Any Data Type", .FieldType = "All fields", .EmptyField = True, .Template = "never;"},
            New DataTypeTemplate With {.Level = 2, .Type = "Any Data Type", .FieldType = "All fields", .Template = "<#Ordinal#>/<#OrdinalMatched#>;"})
        ' Per field, the first fitting level-1 entry is written, then the level-2 entry. Id takes
        ' "key", and Name takes "text" because its NativeFieldType is unset. Age and Notes take no
        ' level-1 text at all, and "never;" appears nowhere.
        Dim folder As String = Generate(NewMain("", "", masters, lowerCase, columns), {customer, invoice}, "def wanted(t):" & vbLf & "    return t != 'text'")

        ' Ordinal counts the fields from 0; OrdinalMatched reads 1, 3, 5 and 7 for the four
        ' fields.
        Assert.Equal("master;key Id;0/1;text Name;1/3;2/5;3/7;", Output(folder, "Customer.txt"))
        ' Invoice's Kind is "Detail", so no masters prefix is written; its one key field takes the
        ' key entry and the level-2 entry.
        Assert.Equal("key Number;0/1;", Output(folder, "Invoice.txt"))
    End Sub

    <Fact>
    Public Sub EntryConditionsCompareGlobalsAllOrAny()
        Dim both As New DataTypeTemplate With {.Level = 1, .Type = "Any Data Type", .FieldType = "All fields", .Template = "<#FieldName#>;"}
        ' The expected output shows "integer" matching Integer and "True" matching a nullable
        ' "YES". So with both conditions required, only Age fits.
        both.Conditions.AddRange({Cond("NETDataType", "integer"), Cond("IS_NULLABLE", "True")})
        Dim either As New DataTypeTemplate With {.Level = 1, .Type = "Any Data Type", .FieldType = "All fields", .OrField = True,
                                                 .PropertyOperator = "Increase Column Ordinal/Index", .Template = "<#FieldName#>@<#Ordinal#>;"}
        either.Conditions.AddRange(both.Conditions)
        ' Under "any", Id, Age and Name each satisfy at least one condition; Code, a non-nullable
        ' String, satisfies neither.
        Dim folder As String = Generate(NewMain("", "", Section("all", both), Section("any", either)),
                                        {NewTable("T", NewColumn("Id", "Integer"), NewColumn("Code", "String"), NewColumn("Age", "Integer", False, "YES"), NewColumn("Name", "String", False, "YES"))}, "")

        ' With the "Increase Column Ordinal/Index" operator, Ordinal reads 0, 3 and 5 for Id, Age
        ' and Name, not their positions 0, 2 and 3.
        Assert.Equal("Age;Id@0;Age@3;Name@5;", Output(folder, "T.txt"))
    End Sub

    <Fact>
    Public Sub WritesTypesInTheOutputLanguage()
        Dim main As MainLevelTemplate = NewMain("", "(<#AllFields#>)(<#AllKeys#>)(<#AllFieldsNoKeys#>)", New SectionTemplate With {.Description = "f", .Detail = "<#NETDataType#> <#FieldName#>;"})
        ' A second main level still sees the original types.
        Dim proper As MainLevelTemplate = NewMain("", "", New SectionTemplate With {.Description = "p", .Detail = ";<#ProperNETDataType#>"})
        ' BuildSingleFile puts both main levels' output into T.txt, one after the other.
        Dim folder As String = Generate({main, proper}, {NewTable("T", NewColumn("Id", "Integer", True), NewColumn("Name", "String"), NewColumn("Price", "Decimal"))}, "",
                                        "OutputLanguage=C#", "BuildSingleFile=True", "OutputFile=T.txt")

        ' For C#, Integer becomes int and String becomes string, while Decimal stays Decimal.
        ' AllKeys holds only Id, and AllFieldsNoKeys holds the rest. ProperNETDataType in the
        ' second level gives the unconverted names.
        Assert.Equal("int Id;string Name;Decimal Price;(int Id,string Name,Decimal Price)(int Id)(string Name,Decimal Price);Integer;String;Decimal", Output(folder, "T.txt"))
    End Sub

    <Fact>
    Public Sub ConvertsBooleansAndTypeNamesForTheLanguage()
        Dim generator As New GenerateCode
        ' " yes " is trimmed and read as true, and "1" counts as true. An unrecognised "maybe"
        ' gives False, and the case follows the language: "true" for C#, "True" for VB.
        Assert.Equal({"true", "True", "False", "false"}, {generator.ConvBool(" yes ", "C#"), generator.ConvBool("1", "VB"), generator.ConvBool("maybe", "VB"), generator.ConvBool("NO", "C#")})
        ' C# maps Boolean to bool, Single to float and Date to DateTime, while VB keeps Single.
        Assert.Equal({"bool", "float", "DateTime", "Single"}, {generator.GetNETType("C#", "Boolean"), generator.GetNETType("C#", "Single"), generator.GetNETType("C#", "Date"), generator.GetNETType("VB", "Single")})
    End Sub

End Class
