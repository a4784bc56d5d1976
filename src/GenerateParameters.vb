' Holds one set of generator settings as a string-keyed dictionary whose keys are all preset to
' defaults by the constructor, alongside a bindable list of custom property values, a file name
' and a dirty flag. Every setting is a string, so switches such as BuildSingleFile and the GFlag
' entries hold the text "False" and readers must parse them. The class is marked serializable so a
' whole parameter set can be persisted, and IsDirty is not changed by edits to either collection.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System
Imports System.Collections.Generic

<Serializable()> _
Public Class GenerateParameters

    ''' <summary>
    ''' Keys compare case-sensitively under the default comparer, so "Namespace" and "NameSpace"
    ''' below are separate entries, and indexing a key the constructor did not add throws
    ''' KeyNotFoundException.
    ''' </summary>
    Public Values As New Dictionary(Of String, String)
    Public FileName As String

    ''' <summary>
    ''' Being public, this backing field can be written without going through IsDirty.
    ''' </summary>
    Public _IsDirty As Boolean
    Public Property IsDirty() As Boolean
        Get
            Return _IsDirty
        End Get
        Set(ByVal Value As Boolean)
            _IsDirty = Value
        End Set
    End Property

    ''' <summary>
    ''' BindingList raises ListChanged when items are added, removed or reset, which lets bound
    ''' lists in a UI refresh.
    ''' </summary>
    Public CustomValues As New BindingList(Of PropertyValue)

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException on a repeated key, so each key may appear only once
    ''' here or every construction fails.
    ''' </summary>
    Public Sub New()

        ' Add the initial values.

        'Settings
        Values.Add("TemplateFile", "")
        Values.Add("OutputDirectory", "")
        Values.Add("OutputLanguage", "VB")

        'DB Connection Maker
        Values.Add("DatabaseFile", "")
        Values.Add("DatabaseName", "")
        Values.Add("TableName", "")

        'DB Codegen Tool
        Values.Add("Namespace", "")
        Values.Add("OutputFile", "")
        Values.Add("AuthorName", "")
        Values.Add("Modified", "")
        Values.Add("NameSpace", "")
        Values.Add("Assembly", "")
        Values.Add("ShortTime", "")
        Values.Add("LongTime", "")
        Values.Add("ClassName", "")
        Values.Add("FieldWidth", "")
        Values.Add("Version", "")
        Values.Add("FileVersion", "")
        Values.Add("Company", "")
        Values.Add("Trademark", "")
        Values.Add("ConnectionString", "")
        Values.Add("Process", "All Tables")
        Values.Add("BuildSingleFile", "False")
        Values.Add("BuildRootOnce", "False")
        Values.Add("CheckedItems", "False")

        'Webservice Tool
        Values.Add("ServiceName", "")
        Values.Add("InterfaceName", "")
        Values.Add("URL", "")
        Values.Add("URI", "")
        Values.Add("NameSpace2", "")

        'Settings
        Values.Add("GFlag1", "False")
        Values.Add("GFlag2", "False")
        Values.Add("GFlag3", "False")
        Values.Add("GFlag4", "False")
        Values.Add("GFlag5", "False")
        Values.Add("GFlag6", "False")
        Values.Add("GFlag7", "False")
        Values.Add("GFlag8", "False")
        Values.Add("GFlag9", "False")
        Values.Add("GFlag10", "False")
        Values.Add("GFlag11", "False")
        Values.Add("GFlag12", "False")
        Values.Add("GFlag13", "False")
        Values.Add("GFlag14", "False")
        Values.Add("GFlag15", "False")
        Values.Add("GFlag16", "False")
        Values.Add("GFlag17", "False")
        Values.Add("GFlag18", "False")
        Values.Add("GFlag19", "False")
        Values.Add("GFlag20", "False")

        ' Marks the freshly built defaults as unchanged.
        _IsDirty = False

    End Sub
End Class
