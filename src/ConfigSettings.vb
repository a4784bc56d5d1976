Imports System.ComponentModel
''' <summary>
''' Marked serializable because whole instances are saved and loaded by Utils.SaveFile and
''' Utils.LoadSerializedFile; BinaryFormatter restores every field, private ones included, and runs
''' neither the constructor nor field initializers.
''' </summary>
<Serializable()>
Public Class ConfigSettings
    Private _Type As String
    Private _ColumnName As String
    ''' <summary>
    ''' Starts with four entries, Custom1 to Custom4, each empty; Dictionary.Add throws on a
    ''' repeated key, so the constructor's keys must stay unique.
    ''' </summary>
    Public Values As New Dictionary(Of String, String)
    ''' <summary>
    ''' Each value is a two-element array: element 0 is a label such as "Flag 7" and element 1 a
    ''' second text, set by the constructor to empty or to "description".
    ''' </summary>
    Public PairValues As New Dictionary(Of String, String())
    ''' <summary>
    ''' Both lists start empty; BindingList raises ListChanged when an item is added, removed or
    ''' replaced, so bound controls can follow edits.
    ''' </summary>
    Public FieldFunctions As New BindingList(Of PairValue)
    Public PropertyCustomizations As New BindingList(Of PairValue)


    ''' <summary>
    ''' Seeds a new settings object with 4 Values and 61 PairValues (20 Flag, 20 TableFlag, 20 GFlag
    ''' and FunctionCode). A loaded file skips this constructor, so any key missing from the saved
    ''' file stays missing, and a lookup of it throws KeyNotFoundException.
    ''' </summary>
    Public Sub New()
        Values.Add("Custom1", "")
        Values.Add("Custom2", "")
        Values.Add("Custom3", "")
        Values.Add("Custom4", "")

        PairValues.Add("Flag1", New String() {"Flag 1", ""})
        PairValues.Add("Flag2", New String() {"Flag 2", ""})
        PairValues.Add("Flag3", New String() {"Flag 3", ""})
        PairValues.Add("Flag4", New String() {"Flag 4", ""})
        PairValues.Add("Flag5", New String() {"Flag 5", ""})
        PairValues.Add("Flag6", New String() {"Flag 6", ""})
        PairValues.Add("Flag7", New String() {"Flag 7", ""})
        PairValues.Add("Flag8", New String() {"Flag 8", ""})
        PairValues.Add("Flag9", New String() {"Flag 9", ""})
        PairValues.Add("Flag10", New String() {"Flag 10", ""})
        PairValues.Add("Flag11", New String() {"Flag 11", ""})
        PairValues.Add("Flag12", New String() {"Flag 12", ""})
        PairValues.Add("Flag13", New String() {"Flag 13", ""})
        PairValues.Add("Flag14", New String() {"Flag 14", ""})
        PairValues.Add("Flag15", New String() {"Flag 15", ""})
        PairValues.Add("Flag16", New String() {"Flag 16", ""})
        PairValues.Add("Flag17", New String() {"Flag 17", ""})
        PairValues.Add("Flag18", New String() {"Flag 18", ""})
        PairValues.Add("Flag19", New String() {"Flag 19", ""})
        PairValues.Add("Flag20", New String() {"Flag 20", ""})

        ' The number N in each key of the three series gives the label "Flag N", so Flag3,
        ' TableFlag3 and GFlag3 all start labelled "Flag 3" and differ only by key; only this
        ' series and FunctionCode start with "description" as element 1.
        PairValues.Add("TableFlag1", New String() {"Flag 1", "description"})
        PairValues.Add("TableFlag2", New String() {"Flag 2", "description"})
        PairValues.Add("TableFlag3", New String() {"Flag 3", "description"})
        PairValues.Add("TableFlag4", New String() {"Flag 4", "description"})
        PairValues.Add("TableFlag5", New String() {"Flag 5", "description"})
        PairValues.Add("TableFlag6", New String() {"Flag 6", "description"})
        PairValues.Add("TableFlag7", New String() {"Flag 7", "description"})
        PairValues.Add("TableFlag8", New String() {"Flag 8", "description"})
        PairValues.Add("TableFlag9", New String() {"Flag 9", "description"})
        PairValues.Add("TableFlag10", New String() {"Flag 10", "description"})
        PairValues.Add("TableFlag11", New String() {"Flag 11", "description"})
        PairValues.Add("TableFlag12", New String() {"Flag 12", "description"})
        PairValues.Add("TableFlag13", New String() {"Flag 13", "description"})
        PairValues.Add("TableFlag14", New String() {"Flag 14", "description"})
        PairValues.Add("TableFlag15", New String() {"Flag 15", "description"})
        PairValues.Add("TableFlag16", New String() {"Flag 16", "description"})
        PairValues.Add("TableFlag17", New String() {"Flag 17", "description"})
        PairValues.Add("TableFlag18", New String() {"Flag 18", "description"})
        PairValues.Add("TableFlag19", New String() {"Flag 19", "description"})
        PairValues.Add("TableFlag20", New String() {"Flag 20", "description"})

        PairValues.Add("GFlag1", New String() {"Flag 1", ""})
        PairValues.Add("GFlag2", New String() {"Flag 2", ""})
        PairValues.Add("GFlag3", New String() {"Flag 3", ""})
        PairValues.Add("GFlag4", New String() {"Flag 4", ""})
        PairValues.Add("GFlag5", New String() {"Flag 5", ""})
        PairValues.Add("GFlag6", New String() {"Flag 6", ""})
        PairValues.Add("GFlag7", New String() {"Flag 7", ""})
        PairValues.Add("GFlag8", New String() {"Flag 8", ""})
        PairValues.Add("GFlag9", New String() {"Flag 9", ""})
        PairValues.Add("GFlag10", New String() {"Flag 10", ""})
        PairValues.Add("GFlag11", New String() {"Flag 11", ""})
        PairValues.Add("GFlag12", New String() {"Flag 12", ""})
        PairValues.Add("GFlag13", New String() {"Flag 13", ""})
        PairValues.Add("GFlag14", New String() {"Flag 14", ""})
        PairValues.Add("GFlag15", New String() {"Flag 15", ""})
        PairValues.Add("GFlag16", New String() {"Flag 16", ""})
        PairValues.Add("GFlag17", New String() {"Flag 17", ""})
        PairValues.Add("GFlag18", New String() {"Flag 18", ""})
        PairValues.Add("GFlag19", New String() {"Flag 19", ""})
        PairValues.Add("GFlag20", New String() {"Flag 20", ""})

        PairValues.Add("FunctionCode", New String() {"Function Code", "description"})
    End Sub


    ''' <summary>
    ''' Serialized with the other fields, but LoadSerializedFile overwrites it with the path the
    ''' file was read from, so after a load it names that file; a new object starts with an empty
    ''' string.
    ''' </summary>
    Private _SettingsFileName As String = String.Empty
    Public Property FileName() As String
        Get
            Return _SettingsFileName
        End Get
        Set(ByVal value As String)
            _SettingsFileName = value
        End Set
    End Property

End Class
