''' <summary>
''' Checks that generator parameters and config settings survive being saved and loaded, and that
''' loading refuses a file holding any other type. Besides the values set here, the test expects
''' defaults such as Process "All Tables" and the pair Flag1. It also expects FileName to be set to
''' the path that was loaded.
''' </summary>
Public Class SettingsFilesTests

    <Fact>
    Public Sub ParametersAndConfigSettingsSurviveSaveAndLoad()
        Dim folder As String = NewFolder()
        Dim generator As New GenerateCode
        generator.ModifyProperty("OutputLanguage", "C#")
        ' "Extra" is not one of the default keys, so ModifyProperty is expected to add it.
        generator.ModifyProperty("Extra", "added")
        Dim parametersFile As String = Path.Combine(folder, "parameters.bin")
        Utils.SaveFile(parametersFile, generator.GenerateParameters)
        Dim config As New ConfigSettings
        config.Values("Custom1") = "one"
        Dim configFile As String = Path.Combine(folder, "config.bin")
        Utils.SaveFile(configFile, config)

        Dim parameters = CType(Utils.LoadSerializedFile(parametersFile), GenerateParameters)
        Dim loadedConfig = CType(Utils.LoadSerializedFile(configFile), ConfigSettings)

        Assert.Equal("C#", parameters.Values("OutputLanguage"))
        Assert.Equal("added", parameters.Values("Extra"))
        Assert.Equal("All Tables", parameters.Values("Process"))
        ' FileName is never assigned before saving, so the load is expected to set it to the path
        ' it read.
        Assert.Equal(parametersFile, parameters.FileName)
        Assert.Equal("one", loadedConfig.Values("Custom1"))
        Assert.Equal(New String() {"Flag 1", ""}, loadedConfig.PairValues("Flag1"))
        Assert.Equal(configFile, loadedConfig.FileName)

        ' A file that holds any other type is refused before that type is built.
        Dim otherFile As String = Path.Combine(folder, "other.bin")
        ' Version is a serializable framework type but none of the settings types, so loading it
        ' must throw.
        Utils.SaveFile(otherFile, New Version(1, 2))
        Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() Utils.LoadSerializedFile(otherFile))
    End Sub

End Class
