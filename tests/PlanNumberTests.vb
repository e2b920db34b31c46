Imports Xunit

''' <summary>
''' Each test writes sheet numbers into the detectors that each viewport shows and checks their
''' first attribute.
''' </summary>
Public Class PlanNumberTests

    <Fact>
    Public Sub SheetNumberGoesIntoTheDetectorsItsViewportShows()
        Open("plan.xml")
        ' Runs with the licence refused.
        Run(AddressOf Plugin(False).BlockPlanNum)
        Assert.Equal("3", Text("A1"))
        ' A5 is shown on two sheets, so the numbers are joined with " ; ".
        Assert.Equal("1 ; 3", Text("A5"))
        Assert.Equal("", Text("A2"))
        Assert.Equal("", Text("A6"))
        ' A frozen layer, and a layer frozen in that viewport, get nothing.
        Assert.Equal("x", Text("A3"))
        Assert.Equal("", Text("A4"))
    End Sub

    <Fact>
    Public Sub ClearEmptiesEveryTarget()
        Open("plan.xml")
        Run(AddressOf Plugin(False).BlockPlanNum_Clear)
        Assert.Equal("", Text("A5"))
        Assert.Equal("", Text("A3"))
    End Sub

    <Fact>
    Public Sub TwistedViewportShowsATurnedRectangle()
        ' Adds a twist to the viewport that freezes VpAus; A5 then keeps only 1, and A6 gets 3.
        Open("plan.xml", "FrozenLayers='VpAus'", "FrozenLayers='VpAus' TwistAngle='1.5707963267948966'")
        Run(AddressOf Plugin(False).BlockPlanNum)
        Assert.Equal("3", Text("A1"))
        Assert.Equal("1", Text("A5"))
        Assert.Equal("3", Text("A6"))
    End Sub

    <Fact>
    Public Sub AnotherViewportOnTheSheetLeavesTheViewAsItIs()
        ' A small viewport elsewhere on the sheet leaves A1 at 3.
        Open("plan.xml", "<Viewport Layer='AF' Width='200'", "<Viewport Width='10' Height='10' ViewHeight='10' ViewCenter='1000,1000'/><Viewport Layer='AF' Width='200'")
        Run(AddressOf Plugin(False).BlockPlanNum)
        Assert.Equal("3", Text("A1"))
    End Sub

    <Fact>
    Public Sub BlockShownOnTwoSheetsCollectsBothNumbers()
        ' After this rename, A1 collects 3 and 7.
        Open("plan.xml", "Konfig_2", "Konfig_Block")
        Run(AddressOf Plugin(False).BlockPlanNum)
        Assert.Equal("3 ; 7", Text("A1"))
        Assert.Equal("1 ; 3", Text("A5"))
    End Sub

    <Fact>
    Public Sub NoNumberingBlockOrTwoGiveAnEmptyNumber()
        ' With no block named Plankopf, or with two of them, that sheet's number is empty, which
        ' leaves "1 ; ".
        Open("plan.xml", "Name='Plankopf'", "Name='Other'")
        Run(AddressOf Plugin(False).BlockPlanNum)
        Assert.Equal("1 ; ", Text("A5"))
        Open("plan.xml", "Name='PK2'", "Name='Plankopf'")
        Run(AddressOf Plugin(False).BlockPlanNum)
        Assert.Equal("1 ; ", Text("A5"))
    End Sub

End Class
