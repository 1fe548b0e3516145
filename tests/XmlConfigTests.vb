Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' Exercises XmlConfig against a real file in the temp folder, with each test getting its own file
''' because xUnit builds a new instance per test and calls Dispose afterwards. The tests cover
''' creating a missing file, reading elements with a fallback, persisting writes, skipping unchanged
''' writes, saving from cache or a dictionary, and surfacing parse errors.
''' </summary>
Public Class XmlConfigTests
    Implements IDisposable

    ''' <summary>
    ''' A GUID name keeps tests from sharing or clobbering each other's file.
    ''' </summary>
    Private ReadOnly FilePath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(FilePath)
    End Sub

    <Fact>
    Public Sub MissingFileIsCreatedWithEmptyEnvRoot()
        Dim config As New XmlConfig(FilePath)

        Dim xmlDoc As New XmlDocument()
        xmlDoc.Load(FilePath)
        Assert.Equal("env", xmlDoc.DocumentElement.Name)
        Assert.Equal(0, xmlDoc.DocumentElement.ChildNodes.Count)
        Assert.Equal("none", config.GetData("colour", "none"))
    End Sub

    <Fact>
    Public Sub GetDataReadsHandWrittenFile()
        File.WriteAllText(FilePath, "<?xml version=""1.0""?>" & vbLf &
                          "<env>" & vbLf & "  <!-- colours -->" & vbLf & "  <colour>blue</colour>" & vbLf &
                          "  <!-- others -->" & vbLf & "  <empty />" & vbLf & "</env>")

        Dim config As New XmlConfig(FilePath)

        ' Comments between elements don't prevent the lookup by element name.
        Assert.Equal("blue", config.GetData("colour", "none"))
        ' An empty element yields an empty string, not the fallback.
        Assert.Equal("", config.GetData("empty", "none"))
        Assert.Equal("none", config.GetData("size", "none"))
    End Sub

    <Fact>
    Public Sub SetDataWritesNewAndChangedValues()
        Dim config As New XmlConfig(FilePath)

        Assert.True(config.SetData("colour", "blue"))
        Assert.True(config.SetData("size", "10"))
        Assert.True(config.SetData("colour", "red"))

        Dim reopened As New XmlConfig(FilePath)
        Assert.Equal("red", reopened.GetData("colour", "none"))
        Assert.Equal("10", reopened.GetData("size", "none"))
    End Sub

    <Fact>
    Public Sub SetDataWithUnchangedValueWritesNothing()
        Dim config As New XmlConfig(FilePath)
        config.SetData("colour", "blue")
        ' The file is overwritten behind the config's back, so the check below shows that SetData
        ' compares against its in-memory copy, not the disk.
        Dim handWritten As String = "<env><colour>green</colour></env>"
        File.WriteAllText(FilePath, handWritten)

        ' Returns True even though nothing is written.
        Assert.True(config.SetData("colour", "blue"))

        Assert.Equal(handWritten, File.ReadAllText(FilePath))
    End Sub

    <Fact>
    Public Sub SaveConfigFileWritesCacheOrReplacesFileWithDictionary()
        Dim config As New XmlConfig(FilePath)
        config.SetData("colour", "blue")
        File.Delete(FilePath)

        ' With no argument, the cached values are written, recreating the deleted file.
        config.SaveConfigFile()
        Assert.Equal("blue", New XmlConfig(FilePath).GetData("colour", "none"))

        Dim items As New Dictionary(Of String, String)
        items.Add("size", "10")
        ' The dictionary replaces every entry, so colour disappears both in memory and on disk.
        config.SaveConfigFile(items)

        Assert.Equal("none", config.GetData("colour", "none"))
        Assert.Equal("10", config.GetData("size", "none"))
        Dim reopened As New XmlConfig(FilePath)
        Assert.Equal("none", reopened.GetData("colour", "none"))
        Assert.Equal("10", reopened.GetData("size", "none"))
    End Sub

    <Fact>
    Public Sub MalformedFileLoadErrorReachesCaller()
        File.WriteAllText(FilePath, "<env><colour>blue</env>")

        ' The load error propagates from the constructor instead of being swallowed.
        Assert.Throws(Of XmlException)(Function() New XmlConfig(FilePath))
    End Sub

End Class
