Imports System.IO
Imports Xunit

''' <summary>
''' Each test numbers detectors in detectors.xml through typed answers and reads the first
''' attribute's text or the block's layer back.
''' </summary>
Public Class NumberingTests

    <Fact>
    Public Sub MldNumNumbersPickedBlocksAndAttributes()
        Open("detectors.xml")
        ' The first number BMZ 12/3 gives B1 the text BMZ 12/03 and the next pick BMZ 12/04, with
        ' the counter written in two digits.
        Run(AddressOf Plugin().MldNum, "BMZ 12/3", "B1", "B21", "")
        Assert.Equal("BMZ 12/03", Text("B1"))
        Assert.Equal("BMZ 12/04", Text("B2"))
    End Sub

    <Fact>
    Public Sub FirstNumberFormsCarryOverToTheNextRun()
        Open("detectors.xml")
        Dim main = Plugin()
        ' BMZ 012/5 sets prefix BMZ and group 012, and B1 gets BMZ 012/05.
        Run(AddressOf main.MldNum, "BMZ 012/5", "B1", "")
        Assert.Equal("BMZ 012/05", Text("B1"))
        ' 3/7 keeps prefix BMZ and group 012 and takes only the counter 7.
        Run(AddressOf main.MldNum, "3/7", "B21", "")
        Assert.Equal("BMZ 012/07", Text("B2"))
        ' A bare 9 starts group 009 at counter 01.
        Run(AddressOf main.MldNum, "9", "B31", "")
        Assert.Equal("BMZ 009/01", Text("B3"))
        ' ABC 4 brings a new prefix, giving ABC 4/01.
        Run(AddressOf main.MldNum, "ABC 4", "B1", "")
        Assert.Equal("ABC 4/01", Text("B1"))
    End Sub

    <Fact>
    Public Sub KeywordsChangeTheGroupAndMarkTheLastBlock()
        Open("detectors.xml")
        ' ++ takes the group from 1 to 11 for the B21 pick; - and N then lead to the new first
        ' number BMZ 7/2, and e ends the run; each of the three texts ends in E.
        Run(AddressOf Plugin().MldNum, "1/1", "B1", "++", "B21", "-", "N", "BMZ 7/2", "B31", "e")
        Assert.Equal("1/01E", Text("B1"))
        Assert.Equal("11/01E", Text("B2"))
        Assert.Equal("BMZ 7/02E", Text("B3"))
    End Sub

    <Fact>
    Public Sub EnterAtTheFirstNumberKeepsTheRunningNumberAndEscEnds()
        Open("detectors.xml")
        Dim main = Plugin()
        Run(AddressOf main.MldNum, "BMZ 12/3", "B1", "")
        ' Enter at the first number keeps the running counter, so B2 follows B1's 03 with 04.
        Run(AddressOf main.MldNum, "", "B21", "")
        Assert.Equal("BMZ 12/04", Text("B2"))
        ' *Cancel* at the first number ends the command, so B3 keeps its empty text.
        Run(AddressOf main.MldNum, "*Cancel*", "B31", "")
        Assert.Equal("", Text("B3"))
    End Sub

    <Fact>
    Public Sub MldNumLayMovesEachBlockOntoItsGroupLayer()
        Open("detectors.xml")
        ' + between the picks moves to the next group: B1 goes onto 0012 and B2 onto 0013, and the
        ' new layers get colours 11 and 21.
        Run(AddressOf Plugin().MldNumLay, "12", "B1", "+", "B21", "")
        Assert.Equal("BRSS_LINE_0012", Block("B1").@Layer)
        Assert.Equal("BRSS_LINE_0013", Block("B2").@Layer)
        Assert.Equal("11", Layer("BRSS_LINE_0012").@Color)
        Assert.Equal("21", Layer("BRSS_LINE_0013").@Color)
    End Sub

    <Fact>
    Public Sub DarkColourCounterStepsThroughIndexesEndingInTwo()
        ' Open returns the folder, so the config is written beside the drawing; with DARKCOLOR=1
        ' the colours run 11, 22, 32.
        File.WriteAllText(Path.Combine(Open("detectors.xml"), "TORTERIO_BrspTools.Conf"), "DARKCOLOR=1")
        Run(AddressOf Plugin().MldNumLay, "12", "B1", "+", "B21", "+", "B31", "")
        Assert.Equal("11", Layer("BRSS_LINE_0012").@Color)
        Assert.Equal("22", Layer("BRSS_LINE_0013").@Color)
        Assert.Equal("32", Layer("BRSS_LINE_0014").@Color)
    End Sub

    <Fact>
    Public Sub ConfigFileBesideTheDrawingSetsNamesAndFormats()
        Dim settings = {"MLDLayerPraefix=PRE_", "MLDLayerSuffix=_S", "MLDNUMFORMAT=000", "MLDNUMFORMATEINZEL=000"}
        File.WriteAllLines(Path.Combine(Open("detectors.xml"), "TORTERIO_BrspTools.Conf"), settings)
        Run(AddressOf Plugin().MldNumLay, "12", "B1", "")
        Assert.Equal("12/001", Text("B1"))
        ' Group 12 appears as 012 in the layer name PRE_012_S, and the counter appears as 001 in
        ' the text 12/001.
        Assert.Equal("PRE_012_S", Block("B1").@Layer)
    End Sub

    <Fact>
    Public Sub CreateLayerFromBRSNumMovesNumberedBlocksOntoTheirGroupLayer()
        ' With NR named as the number attribute, B1 and B2 go onto BRSS_LINE_0005 and B3 stays on
        ' Melder.
        File.WriteAllText(Path.Combine(Open("detectors.xml"), "TORTERIO_BrspTools.Conf"), "MLDNUMATT=NR")
        Run(AddressOf Plugin().CreateLayerFromBRSNum)
        Assert.Equal("BRSS_LINE_0005", Block("B1").@Layer)
        Assert.Equal("BRSS_LINE_0005", Block("B2").@Layer)
        Assert.Equal("Melder", Block("B3").@Layer)
        Assert.Equal("11", Layer("BRSS_LINE_0005").@Color)
    End Sub

End Class
