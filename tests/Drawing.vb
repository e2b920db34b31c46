Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Xunit

' The commands share the host's active document and the console: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Plays the host for a test: opens a drawing, types answers, reads back what the host would save.</summary>
Public Module Drawing

    ''' <summary>
    ''' Copies the drawings into a new folder, makes the edits (old, new, old, new …) in the named
    ''' one, opens it as the active document with the settings' defaults, and gives the folder.
    ''' </summary>
    Public Function Open(name As String, ParamArray edits As String()) As String
        Dim folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        For Each source In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Drawings"))
            File.Copy(source, Path.Combine(folder, Path.GetFileName(source)))
        Next
        Dim text = File.ReadAllText(Path.Combine(folder, name))
        For i = 0 To edits.Length - 1 Step 2
            text = text.Replace(edits(i), edits(i + 1))
        Next
        File.WriteAllText(Path.Combine(folder, name), text)
        Global.EldaZo.My.MySettings.Default.Reload()
        Application.DocumentManager.Open(Path.Combine(folder, name))
        Return folder
    End Function

    ''' <summary>A cMain whose licence check has passed, as a test may set it (or refused).</summary>
    Public Function Plugin(Optional registered As Boolean = True) As Global.EldaZo.cMain
        Dim main As New Global.EldaZo.cMain
        GetType(Global.EldaZo.cMain).GetField("_isRegistered", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(main, registered)
        Return main
    End Function

    ''' <summary>Runs the command with those lines typed and gives what it wrote.</summary>
    Public Function Run(command As Action, ParamArray typed As String()) As String
        Dim written As New StringWriter
        Dim out = Console.Out
        Console.SetIn(New StringReader(String.Join(vbLf, typed) & vbLf))
        Console.SetOut(written)
        Try
            command()
        Finally
            Console.SetOut(out)
        End Try
        Return written.ToString()
    End Function

    ''' <summary>The active drawing as the host saves it.</summary>
    Public Function Saved() As XElement
        Dim file = Path.GetTempFileName()
        Application.DocumentManager.MdiActiveDocument.Database.SaveAs(file)
        Return XElement.Load(file)
    End Function

    Public Function Block(handle As String) As XElement
        Return Saved()...<BlockReference>.Single(Function(b) b.@Handle = handle)
    End Function

    ''' <summary>The text of the block's first attribute.</summary>
    Public Function Text(handle As String) As String
        Return Block(handle).<AttributeReference>.First().@TextString
    End Function

    Public Function Layer(name As String) As XElement
        Return Saved().<LayerTableRecord>.SingleOrDefault(Function(l) l.@Name = name)
    End Function

End Module
