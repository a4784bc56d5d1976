''' <summary>
''' Checks how tables map to output files. Each table gets its own file, named by the OutputFile
''' pattern, and tables marked IgnoreTable are skipped unless they are checked. BuildSingleFile
''' gathers every table into one file. BuildRootOnce decides whether the main level's prefix and
''' postfix wrap the whole file or each table separately.
''' </summary>
Public Class GenerateTableFilesTests

    <Fact>
    Public Sub WritesOneFilePerTableAndSkipsIgnoredTables()
        Dim audit As TableLayout = NewTable("Audit", NewColumn("Id", "Integer", True))
        audit.Properties("IgnoreTable").Value = "True"
        ' shout comes from the script logic. TableDescription is the "<name> rows" text that
        ' NewTable gives, and ServerName and DataSourceName come from the saved server "srv" and
        ' database "ds".
        Dim main As MainLevelTemplate = NewMain("Class <#shout(TableName)#> ' <#TableDescription#> on <#ServerName#>/<#DataSourceName#>" & vbLf,
                                                "End Class ' <#AllFields#> <#FieldCount#>" & vbLf & "' <#ShortTime#>",
                                                New SectionTemplate With {.Description = "fields", .Detail = "  Dim <#FieldName#><#REP,#>" & vbLf})
        Dim folder As String = Generate(main, {NewTable("Customer", NewColumn("Id", "Integer", True), NewColumn("Name", "String")), audit},
                                        "def shout(s):" & vbLf & "    return s.upper()", "OutputFile=<#DatabaseName#>_<#TableName#>.vb")

        Dim lines() As String = Output(folder, "Shop_Customer.vb").Split(CChar(vbLf))
        ' REP writes its comma after every field but the last, so Name gets none. AllFields joins
        ' "name AS type" pairs with commas, and FieldCount is 2.
        Assert.Equal({"Class CUSTOMER ' Customer rows on srv/ds", "  Dim Id,", "  Dim Name", "End Class ' Id AS Integer,Name AS String 2"}, lines.Take(4))
        ' ShortTime changes from run to run, so the text after "' " is only checked to parse as a
        ' time.
        Assert.True(DateTime.TryParse(lines(4).Substring(2), Nothing), lines(4))
        Assert.False(File.Exists(Path.Combine(folder, "Shop_Audit.vb")))
    End Sub

    <Fact>
    Public Sub BuildsOnlyTheCheckedTables()
        Dim audit As TableLayout = NewTable("Audit")
        audit.Properties("IgnoreTable").Value = "True"
        ' With Process=Checked, only the pipe-separated names are built. Invoice and Audit are
        ' built even though Audit has IgnoreTable set, and Customer is left out.
        Dim folder As String = Generate(NewMain("<#TableName#>", ""), {NewTable("Customer"), NewTable("Invoice"), audit}, "",
                                        "Process=Checked", "CheckedItems=Invoice|Audit|")

        Assert.Equal({"Audit.txt", "Invoice.txt"}, Directory.GetFiles(folder, "*.txt").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal("Invoice", Output(folder, "Invoice.txt"))
    End Sub

    <Fact>
    Public Sub BuildsOneCombinedFile()
        Dim main As MainLevelTemplate = NewMain("[", "]", New SectionTemplate With {.Description = "s", .PrefixTemplate = "<#TableName#>;"})
        Dim tables() As TableLayout = {NewTable("A"), NewTable("B")}

        ' With BuildRootOnce, the prefix and postfix appear once around all tables; without it,
        ' they wrap each table.
        Assert.Equal("[A;B;]", Output(Generate(main, tables, "", "BuildSingleFile=True", "BuildRootOnce=True", "OutputFile=All.txt"), "All.txt"))
        Assert.Equal("[A;][B;]", Output(Generate(main, tables, "", "BuildSingleFile=True", "OutputFile=All.txt"), "All.txt"))
    End Sub

End Class
