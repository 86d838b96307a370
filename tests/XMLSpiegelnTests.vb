Imports System.IO
Imports Xunit

Public Class XMLSpiegelnTests
    ''' <summary>
    ''' Builds a bar with one piece of length 1000 and 600 of steel inserted 100 deep. It has
    ''' asymmetric angles 45/90 and cut heights 10/20, plus one treatment at 250, so any swap or
    ''' shift in mirroring changes a checked value.
    ''' </summary>
    Private Shared Function Bar(ByVal profile As String, ByVal mirrored As String) As XElement
        Return <Stabdaten ProfilName=<%= profile %>>
                   <Teiledaten TeileNr="1" Laenge="1000" Stahllaenge="600" StahlEinschubtiefe="100"
                       Angehrung="45" Abgehrung="90" KappHoeheAnschnitt="10" KappHoeheAbschnitt="20" Mirrored=<%= mirrored %>>
                       <Treatment XPos="250" Mirrored=<%= mirrored %>/>
                   </Teiledaten>
               </Stabdaten>
    End Function

    ''' <summary>
    ''' The returned order fixes the meaning of the expected arrays: insertion depth, both angles,
    ''' both cut heights, piece flag, treatment position, treatment flag.
    ''' </summary>
    Private Shared Function Piece(ByVal bar As XElement) As String()
        Dim p As XElement = bar.Element("Teiledaten")
        Return {p.@StahlEinschubtiefe, p.@Angehrung, p.@Abgehrung, p.@KappHoeheAnschnitt, p.@KappHoeheAbschnitt,
                p.@Mirrored, p.<Treatment>.@XPos, p.<Treatment>.@Mirrored}
    End Function

    <Fact>
    Public Sub Option11MirrorsEveryBarOnce()
        ' The second bar's piece has an empty off-cut angle.
        Dim file As String = NewFile("bars.xml", (<Datei><OptiDaten Auftrag="A1"/><%= Bar("P1", "0") %>
                                                      <Stabdaten ProfilName="P2"><Teiledaten Angehrung="45" Abgehrung=""/></Stabdaten></Datei>).ToString)

        Assert.Equal(0, Run(Function() XMLSpiegeln.Program.Main({"11", file})))
        Dim result As XElement = XElement.Load(file)
        Assert.Equal("1", result.<OptiDaten>.@Mirrored)
        ' The insertion depth becomes 1000 - 600 - 100 = 300 and the treatment moves to 1000 - 250
        ' = 750. Angles and cut heights swap, and both Mirrored flags go from 0 to 1. OptiDaten is
        ' marked with Mirrored="1".
        Assert.Equal({"300", "90", "45", "20", "10", "1", "750", "1"}, Piece(result.Element("Stabdaten")))
        ' After the swap, the empty off-cut angle becomes an on-cut angle of 0.
        Assert.Equal({"0", "45"}, {result.<Stabdaten>(1).<Teiledaten>.@Angehrung, result.<Stabdaten>(1).<Teiledaten>.@Abgehrung})

        Dim once As String = IO.File.ReadAllText(file)
        ' A second run with option 11 must leave the text identical, so the file is mirrored only
        ' once rather than toggled.
        Assert.Equal(0, Run(Function() XMLSpiegeln.Program.Main({"11", file})))
        Assert.Equal(once, IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub ProfileDatabaseSaysWhichBarsAreMirrored()
        Dim database As String = NewFile("Profildatenbank.xml", (
            <Profile>
                <profilliste><ProfilName>P1</ProfilName><BearbeitungenSpiegeln>1</BearbeitungenSpiegeln></profilliste>
                <profilliste><ProfilName>P0</ProfilName><BearbeitungenSpiegeln>0</BearbeitungenSpiegeln></profilliste>
            </Profile>).ToString)
        Dim file As String = NewFile("bars.xml", (<Datei><%= Bar("P1", "0") %><%= Bar("P0", "1") %><%= Bar("PX", "0") %></Datei>).ToString)

        Assert.Equal(0, Run(Function() XMLSpiegeln.Program.Main({"0", file, database})))
        Dim bars As XElement() = XElement.Load(file).Elements("Stabdaten").ToArray()
        ' Both listed profiles get the mirrored geometry, and their flags flip: 0 becomes 1 for
        ' P1, 1 becomes 0 for P0.
        Assert.Equal({"300", "90", "45", "20", "10", "1", "750", "1"}, Piece(bars(0)))
        Assert.Equal({"300", "90", "45", "20", "10", "0", "750", "0"}, Piece(bars(1)))
        ' PX is not in the database, so its bar keeps every original value.
        Assert.Equal({"100", "45", "90", "10", "20", "0", "250", "0"}, Piece(bars(2)))
    End Sub

    <Fact>
    Public Sub FailuresGiveOneAndRenameTheFile()
        Dim broken As String = NewFile("broken.xml", "<Datei>")
        AssertFailed(Run(Function() XMLSpiegeln.Program.Main({"11", broken})), broken, ".er")

        Dim noDatabase As String = NewFile("bars.xml", (<Datei><%= Bar("P1", "0") %></Datei>).ToString)
        Dim missing As String = Path.Combine(Path.GetDirectoryName(noDatabase), "Profildatenbank.xml")
        AssertFailed(Run(Function() XMLSpiegeln.Program.Main({"0", noDatabase, missing})), noDatabase, ".er")

        ' A treatment cannot be mirrored on a piece without a length.
        Dim noLength As String = NewFile("bars.xml", "<Datei><Stabdaten ProfilName=""P1""><Teiledaten><Treatment XPos=""250""/></Teiledaten></Stabdaten></Datei>")
        ' The whole file is rejected and renamed, not just the bar without a length.
        AssertFailed(Run(Function() XMLSpiegeln.Program.Main({"11", noLength})), noLength, ".er")
    End Sub
End Class
