Imports System.Configuration
Imports Xunit

Public Class XMLRenAttributeTests
    <Fact>
    Public Sub WithoutEntriesTheFileStays()
        WriteRenameConfig("")
        Dim content As String = "<Datei><Teiledaten XPos=""12,25""/></Datei>"
        Dim file As String = NewFile("piece.xml", content)

        ' The text is compared exactly, so without entries not even formatting may change.
        Assert.Equal(0, Run(Function() XMLRenAttribute.Program.Main({"0", file})))
        Assert.Equal(content, IO.File.ReadAllText(file))
        ' The config file written back must still load through the configuration system.
        Assert.NotNull(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).AppSettings)
    End Sub

    <Fact>
    Public Sub EntriesRenameTablesAndColumnsWhateverTheCase()
        ' Entries written in a different case than the file still match, and the replacement names
        ' appear exactly as given.
        WriteRenameConfig("<add original=""teiledaten"" new=""PieceData""/><add original=""XPOS"" new=""XPosition""/>")
        Dim file As String = NewFile("piece.xml", "<Datei><Teiledaten XPos=""12,25""/></Datei>")

        Assert.Equal(0, Run(Function() XMLRenAttribute.Program.Main({"0", file})))
        Assert.Equal("12,25", XElement.Load(file).<PieceData>.@XPosition)
    End Sub

    <Fact>
    Public Sub BrokenFileGivesOneAndIsRenamed()
        WriteRenameConfig("<add original=""Teiledaten"" new=""PieceData""/>")
        Dim file As String = NewFile("broken.xml", "<Datei>")
        ' A parse failure still gives 1 and the .er rename, even when a rename entry would apply.
        AssertFailed(Run(Function() XMLRenAttribute.Program.Main({"0", file})), file, ".er")
    End Sub
End Class
