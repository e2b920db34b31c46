Imports System.IO
Imports Xunit

''' <summary>
''' Each test opens a fresh copy of detectors.xml, runs one command of a new plugin with typed
''' answers, and then reads the drawing back as the host saves it to check handles, layers and
''' attributes.
''' </summary>
Public Class CommandTests

    ''' <summary>The attribute with that tag in the block that replaced B1: text @ position.</summary>
    Private Shared Function Swapped(tag As String) As String
        ' Each call saves and reparses the drawing, so the two calls in one test each check the
        ' swap again.
        Dim drawing = Saved()
        Assert.Empty(drawing...<BlockReference>.Where(Function(b) b.@Handle = "B1"))
        ' B4 is itself a MelderNeu block, so it is left out, and Single then demands exactly one
        ' other MelderNeu block, the one inserted in B1's place.
        Dim block = drawing...<BlockReference>.Single(Function(b) b.@Name = "MelderNeu" AndAlso b.@Handle <> "B4")
        ' The replacement must sit at 10,0,0 on layer Melder in both swap modes; only the
        ' attribute positions differ.
        Assert.Equal("10,0,0@Melder", block.@Position & "@" & block.@Layer)
        Dim attribute = block.<AttributeReference>.Single(Function(a) a.@Tag = tag)
        ' The result joins text and position with @, for example 5/01@12,3,0.
        Return attribute.@TextString & "@" & attribute.@Position
    End Function

    <Fact>
    Public Sub ChangeBlkSwapsTheBlockKeepingTextAndPosition()
        Open("detectors.xml")
        ' The typed answers are B4, then B1, then an empty line, read in that order; afterwards B1
        ' is gone and a new MelderNeu block stands in its place.
        Run(AddressOf Plugin().ChangeBlk, "B4", "B1", "")
        Assert.Equal("5/01@12,3,0", Swapped("NR"))
        ' TYP comes out with empty text at 10,0,0, the position of the block itself.
        Assert.Equal("@10,0,0", Swapped("TYP"))
    End Sub

    <Fact>
    Public Sub ChangeBlkoPosKeepsTheNewBlocksPositions()
        Open("detectors.xml")
        Run(AddressOf Plugin().ChangeBlkoPos, "B4", "B1", "")
        ' NR keeps its text 5/01 but lands at 10,-5,0 instead of the 12,3,0 that ChangeBlk gives.
        Assert.Equal("5/01@10,-5,0", Swapped("NR"))
    End Sub

    <Fact>
    Public Sub ChangeBlkRefusesAPickThatIsNoBlock()
        Open("detectors.xml")
        ' E1 is no block reference, so the command only writes its message to the console, which
        ' Run hands back.
        Assert.Contains("Kein Block gewählt", Run(AddressOf Plugin().ChangeBlk, "B4", "E1", ""))
    End Sub

    <Fact>
    Public Sub FreezeElementMovesElementsOntoOneFrozenCopyOfTheirLayer()
        Open("detectors.xml")
        Run(AddressOf Plugin().FreezeElement, "B1", "B2", "")
        Assert.Equal("Melder_FROZEN", Block("B1").@Layer)
        Assert.Equal("Melder_FROZEN", Block("B2").@Layer)
        Dim frozen = Layer("Melder_FROZEN")
        ' The frozen copy must have colour 1, be frozen and not be plottable, checked in that
        ' order.
        Assert.Equal("1 True False", frozen.@Color & " " & frozen.@IsFrozen & " " & frozen.@IsPlottable)
    End Sub

    <Fact>
    Public Sub AttMoveDragsTheAttributeAndEscLeavesItWhereItWas()
        Open("detectors.xml")
        ' *Cancel* answers the second drag, so B1's attribute moves to 40,50,0 while B2's
        ' attribute keeps 22,3,0.
        Run(AddressOf Plugin().AttMove, "B11", "40,50", "B21", "*Cancel*")
        Assert.Equal("40,50,0", Block("B1").<AttributeReference>.First().@Position)
        Assert.Equal("22,3,0", Block("B2").<AttributeReference>.First().@Position)
    End Sub

    <Fact>
    Public Sub ConvertLayerToRGBKeepsIndexSeven()
        Open("detectors.xml")
        Run(AddressOf Plugin().ConvertLayerToRGB)
        Assert.Equal("255,127,127", Layer("BRSS_LINE_0001").@Color)
        ' BRSS_LINE_0002 keeps index 7 while BRSS_LINE_0001 becomes 255,127,127.
        Assert.Equal("7", Layer("BRSS_LINE_0002").@Color)
        Assert.Equal("1", Layer("Melder").@Color)
    End Sub

    <Fact>
    Public Sub LayerColors2LightGivesLineLayersTheNextColours()
        Open("detectors.xml")
        Run(AddressOf Plugin().LayerColors2Light)
        ' A single run gives BRSS_LINE_1-1, BRSS_LINE_1-2 and BRSS_LINE_0001 the colours 21, 31
        ' and 11, in that order.
        Assert.Equal("21 31 11", Layer("BRSS_LINE_1-1").@Color & " " & Layer("BRSS_LINE_1-2").@Color & " " & Layer("BRSS_LINE_0001").@Color)
    End Sub

    <Fact>
    Public Sub LightColourCounterWrapsAt250()
        Open("detectors.xml")
        Dim main = Plugin()
        ' All twelve calls go to the same plugin, so the colour counter carries over from one run
        ' to the next.
        For i = 1 To 12
            main.LayerColors2Light()
        Next
        ' After one run the colours are 21 and 31; after twelve, 1-1 has reached 241, still under
        ' 250, while 1-2 has passed 250 and shows up as 11.
        Assert.Equal("241 11", Layer("BRSS_LINE_1-1").@Color & " " & Layer("BRSS_LINE_1-2").@Color)
    End Sub

    <Fact>
    Public Sub DKMRedTurnsTheLayerOfPushButtonDetectorsRed()
        Open("detectors.xml")
        Run(AddressOf Plugin().DKMRed)
        ' DKM starts at colour 3, as StartTests shows, and must end at 1.
        Assert.Equal("1", Layer("DKM").@Color)
    End Sub

    <Fact>
    Public Sub KeywordTestPrintsTheKeyword()
        Open("detectors.xml")
        Dim printed As New StringWriter
        Dim listener As New TextWriterTraceListener(printed)
        ' Trace output is caught in a StringWriter, and the listener is removed again so that
        ' later tests do not write into it.
        Trace.Listeners.Add(listener)
        ' Plugin(False) refuses the licence, yet the keyword is still printed.
        Run(AddressOf Plugin(False).KeywordTest, "++")
        Trace.Listeners.Remove(listener)
        ' Trim removes any line ending that the trace write adds.
        Assert.Equal("++", printed.ToString().Trim())
    End Sub

End Class
