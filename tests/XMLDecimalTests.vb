Imports System.Configuration
Imports System.Globalization
Imports Xunit

Public Class XMLDecimalTests
    ''' <summary>
    ''' The converted value uses the current culture's decimal separator, so these tests pass under
    ''' any runner culture, while an untouched value keeps "12,25".
    ''' </summary>
    Private ReadOnly point As String = "12" & CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator & "25"

    <Fact>
    Public Sub DefaultRulesSetTheDecimalSeparator()
        ' The config file is shared across tests, so each test writes its own rename entries
        ' before starting.
        WriteRenameConfig("")
        Dim file As String = NewFile("piece.xml", "<Datei><Teiledaten XPos=""12,25"" XPosition=""12,25"" Stablaenge=""12,25"" Tiefe=""12,25""/></Datei>")

        Assert.Equal(0, Run(Function() XMLDecimal.Program.Main({"0", file})))
        Dim piece As XElement = XElement.Load(file).Element("Teiledaten")
        ' XPos must match whole, Laenge may be a part of the name, Tiefe is off.
        Assert.Equal({point, "12,25", point, "12,25"}, {piece.@XPos, piece.@XPosition, piece.@Stablaenge, piece.@Tiefe})
        ' The rules written back leave the config file readable for the configuration system.
        Assert.NotNull(ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).AppSettings)
    End Sub

    <Fact>
    Public Sub RenameEntriesRenameTablesAndColumnsBeforeTheCheck()
        ' Matching of "xpos" ignores case. Once renamed, XPosition is no longer matched by the
        ' XPos rule and keeps its comma, while Laenge is still converted.
        WriteRenameConfig("<add original=""Teiledaten"" new=""PieceData""/><add original=""xpos"" new=""XPosition""/>")
        Dim file As String = NewFile("piece.xml", "<Datei><Teiledaten XPos=""12,25"" Laenge=""12,25""/></Datei>")

        Assert.Equal(0, Run(Function() XMLDecimal.Program.Main({"0", file})))
        Dim piece As XElement = XElement.Load(file).Element("PieceData")
        Assert.Equal({"12,25", point}, {piece.@XPosition, piece.@Laenge})
    End Sub

    <Fact>
    Public Sub BrokenFileGivesOneAndIsRenamed()
        Dim file As String = NewFile("broken.xml", "<Datei>")
        ' This program marks a failed file with .er, not WagenSplitter's .wer.
        AssertFailed(Run(Function() XMLDecimal.Program.Main({"0", file})), file, ".er")
    End Sub
End Class
