Imports System.IO
Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub LicenceRefusedLeavesTheDrawingAsItWas()
        Open("detectors.xml")
        ' DKM starts at 3 and stays there when the licence is refused.
        Run(AddressOf Plugin(False).DKMRed)
        Assert.Equal("3", Layer("DKM").@Color)
    End Sub

    <Fact>
    Public Sub StartRunsATypedCommandAndSavesTheDrawing()
        Dim folder = Open("plan.xml")
        Dim savedFile = Path.Combine(folder, "saved.xml")
        Dim result = 1
        ' Main gets the drawing and the output path; the typed lines name two commands, followed
        ' by the answer ++.
        Dim written = Run(Sub() result = Example.Program.Main({Path.Combine(folder, "plan.xml"), savedFile}), "torterio_blockplannum", "KeywordTest", "++")
        ' result starts at 1, so 0 shows that Main ran and returned it.
        Assert.Equal(0, result)
        Assert.DoesNotContain("Unbekannter Befehl", written)
        Dim detector = XElement.Load(savedFile)...<BlockReference>.Single(Function(b) b.@Handle = "A1")
        Assert.Equal("3", detector.<AttributeReference>.First().@TextString)
    End Sub

End Class
