Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Xunit

''' <summary>
''' Each test builds the legend on sheet Blatt1 of legend.xml and compares its blocks as
''' "line@position@layer".
''' </summary>
Public Class LegendTests

    ''' <summary>The legend blocks of that name on the sheet: line number @ position @ layer, in order.</summary>
    Private Shared Function Legend(Optional blockName As String = "LegBlk") As String
        ' Only blocks placed directly on layout Blatt1 count, taken in saved order.
        Dim sheet = Saved().<Layout>.Single(Function(l) l.@LayoutName = "Blatt1")
        ' The first attribute's text is the line number, for example 1@200,0,0@BRSS_LINE_0001.
        Return String.Join(" ", sheet.<BlockReference>.Where(Function(b) b.@Name = blockName).
            Select(Function(b) b.<AttributeReference>.First().@TextString & "@" & b.@Position & "@" & b.@Layer))
    End Function

    Private Shared Function Lines(ParamArray edits As String()) As String
        Open("legend.xml", edits)
        Run(AddressOf Plugin().GenUebersicht)
        ' Keeps only the line numbers, for example "1,4".
        Return String.Join(",", Legend().Split(" "c).Select(Function(entry) entry.Split("@"c)(0)))
    End Function

    <Fact>
    Public Sub LegendReplacesTheOldOneWithOneBlockPerLineShownOnTheSheet()
        Open("legend.xml")
        Run(AddressOf Plugin().GenUebersicht)
        ' 3/1 lies outside the viewport; 4/2 comes from the external reference.
        Assert.Equal("1@200,0,0@BRSS_LINE_0001 2@202.5,0,0@BRSS_LINE_0002 4@200,5,0@BRSS_LINE_0004", Legend())
        Assert.Equal("40", Layer("BRSS_LINE_0004").@Color)
        ' BLOCKSKALIERUNG 1.5, written with a dot.
        Assert.Equal("1.5,1.5,1.5", Saved()...<BlockReference>.First(Function(b) b.@Name = "LegBlk").@ScaleFactors)
    End Sub

    <Fact>
    Public Sub EachViewportIsMeasuredByItsOwnView()
        ' Adds a small viewport looking at 1000,1000 ahead of the AF one; the legend stays the
        ' same, so each viewport is judged by its own view.
        Open("legend.xml", "<Viewport Layer='AF'", "<Viewport Width='10' Height='10' ViewHeight='10' ViewCenter='1000,1000'/><Viewport Layer='AF'")
        Run(AddressOf Plugin().GenUebersicht)
        Assert.Equal("1@200,0,0@BRSS_LINE_0001 2@202.5,0,0@BRSS_LINE_0002 4@200,5,0@BRSS_LINE_0004", Legend())
    End Sub

    <Fact>
    Public Sub ExternalReferenceOneFolderUpIsFound()
        ' The xref path is pointed one folder up, and the drawing then moves into plans, so
        ' ..\xref.xml still reaches the copied file.
        Dim folder = Open("legend.xml", "PathName='.\xref.xml'", "PathName='..\xref.xml'")
        Dim plans = Path.Combine(folder, "plans")
        Directory.CreateDirectory(plans)
        File.Move(Path.Combine(folder, "legend.xml"), Path.Combine(plans, "legend.xml"))
        ' Reopens the drawing from its new place, because the file opened before has been moved.
        Application.DocumentManager.Open(Path.Combine(plans, "legend.xml"))
        Run(AddressOf Plugin().GenUebersicht)
        Assert.Equal("1@200,0,0@BRSS_LINE_0001 2@202.5,0,0@BRSS_LINE_0002 4@200,5,0@BRSS_LINE_0004", Legend())
    End Sub

    <Fact>
    Public Sub SingleBuildsTheCurrentLayoutOnly()
        Open("legend.xml")
        Dim main = Plugin()
        ' Before the switch the current layout is not Blatt1, so Blatt1 keeps its old single entry
        ' 9.
        Run(AddressOf main.GenUebersichtSingle)
        Assert.Equal("9@200,0,0@BRSS_LINE_0001", Legend())
        LayoutManager.Current.CurrentLayout = "Blatt1"
        Run(AddressOf main.GenUebersichtSingle)
        ' Once Blatt1 is current, the same plugin builds its three entries.
        Assert.Equal(3, Legend().Split(" "c).Length)
    End Sub

    <Fact>
    Public Sub NameAndAttributeFiltersChooseTheDetectors()
        Assert.Equal("2", Lines("'BLOCKNAMEFILTER'", "'BLOCKNAMEFILTER' TextString='X*,MelderA*'"))
        Assert.Equal("1,4", Lines("'BLOCKNAMEFILTERNEG'", "'BLOCKNAMEFILTERNEG' TextString='*alt'"))
        Assert.Equal("2", Lines("'ATTFILTER'", "'ATTFILTER' TextString='TYP;x'"))
    End Sub

    <Fact>
    Public Sub NoRowCountCommitsNothing()
        Open("legend.xml", "'MAXYCNT' TextString='2'", "'MAXYCNT' TextString='0'")
        ' Record.Exception swallows whatever the command throws when MAXYCNT is 0.
        Record.Exception(Sub() Run(AddressOf Plugin().GenUebersicht))
        ' The old legend 9 is still there, so the failed run committed nothing.
        Assert.Equal("9@200,0,0@BRSS_LINE_0001", Legend())
    End Sub

    <Fact>
    Public Sub BlockNamedByFileIsReadFromThatFile()
        Dim file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Drawings", "LegFile.xml")
        ' LegBlk is replaced by the full path of LegFile.xml, and the legend blocks then carry the
        ' name LegFile.
        Open("legend.xml", "TextString='LegBlk'", "TextString='" & file & "'")
        Run(AddressOf Plugin().GenUebersicht)
        Assert.Equal("1@200,0,0@BRSS_LINE_0001 2@202.5,0,0@BRSS_LINE_0002 4@200,5,0@BRSS_LINE_0004", Legend("LegFile"))
    End Sub

End Class
