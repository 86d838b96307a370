Imports Xunit

Public Class WagenSplitterTests
    ''' <summary>
    ''' Loads the written file and returns the TeileNr attribute of every descendant with that
    ''' element name in document order, so each assertion checks both which parts landed in a file
    ''' and their order.
    ''' </summary>
    Private Shared Function Numbers(ByVal file As String, ByVal element As String) As String()
        Return XElement.Load(file).Descendants(element).Select(Function(e) e.@TeileNr).ToArray()
    End Function

    <Fact>
    Public Sub EachCarriageGetsItsPiecesAndSteelBars()
        ' Piece 12 names its steel bars through StahlTeileNr1 and StahlTeileNr2, and steel bar 13
        ' carries no carriage number but shares piece 13's TeileNr. The assertions show that both
        ' routes put a steel bar into carriage 2, while 104, which matches no piece, appears in
        ' neither output.
        Dim file As String = NewFile("cut.xml", (
            <Datei><OptiZuschnittdaten>
                <Optidaten><!-- bars -->
                    <Stabdaten><Teiledaten TeileNr="11" WagenNr="1" StahlTeileNr="101"/>
                        <Teiledaten TeileNr="12" WagenNr="2" StahlTeileNr1="102" StahlTeileNr2="103"/></Stabdaten>
                    <Stabdaten><Teiledaten TeileNr="13" WagenNr="2"/></Stabdaten>
                </Optidaten>
                <StahlOptidaten><!-- steel bars --><StahlStabdaten>
                    <StahlTeil TeileNr="101" WagenNr="1"/><StahlTeil TeileNr="102"/><StahlTeil TeileNr="103"/>
                    <StahlTeil TeileNr="13"/><StahlTeil TeileNr="104"/>
                </StahlStabdaten></StahlOptidaten>
            </OptiZuschnittdaten></Datei>).ToString)

        Assert.Equal(0, Run(Function() WagenSplitter.Program.Main({file})))
        ' Each output is named after the input plus -W and the carriage number padded to four
        ' digits, so carriage 1 gives cut-W0001.xml.
        Dim first As String = file.Replace("cut.xml", "cut-W0001.xml")
        Dim second As String = file.Replace("cut.xml", "cut-W0002.xml")
        Assert.False(IO.File.Exists(file))
        Assert.Equal({"11"}, Numbers(first, "Teiledaten"))
        Assert.Equal({"101"}, Numbers(first, "StahlTeil"))
        Assert.Equal({"12", "13"}, Numbers(second, "Teiledaten"))
        Assert.Equal({"102", "103", "13"}, Numbers(second, "StahlTeil"))
    End Sub

    <Fact>
    Public Sub OneCarriageRenamesTheFile()
        ' All pieces belong to carriage 3, so the file is not split. Its existing -W0007 suffix is
        ' replaced by W0003, and the text must stay identical.
        Dim content As String = "<Datei><Stabdaten><Teiledaten TeileNr=""11"" WagenNr=""3""/></Stabdaten></Datei>"
        Dim file As String = NewFile("cut-W0007.xml", content)

        Assert.Equal(0, Run(Function() WagenSplitter.Program.Main({file})))
        Assert.False(IO.File.Exists(file))
        Assert.Equal(content, IO.File.ReadAllText(file.Replace("cut-W0007.xml", "cut-W0003.xml")))
    End Sub

    <Fact>
    Public Sub BrokenFileGivesOneAndIsRenamed()
        Dim file As String = NewFile("broken.xml", "<Datei>")
        ' An unclosed root cannot be parsed, so the run returns 1 and the input is renamed with
        ' .wer. Run closes the message box that this path waits on.
        AssertFailed(Run(Function() WagenSplitter.Program.Main({file})), file, ".wer")
    End Sub
End Class
