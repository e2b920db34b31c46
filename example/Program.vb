' The start: plays AutoCAD's part for the plug-in on the stand-in, and no more. It opens the drawing
' named by the first argument, makes one cMain and reads standard input: a line outside a prompt is a
' command name, the lines after it answer that command's prompts. At the end of input it saves the
' drawing to the second argument.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Runtime

Public Module Program

    Public Function Main(args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("Aufruf: Example.exe zeichnung.xml gespeichert.xml < eingaben.txt")
            Return 2
        End If
        Application.DocumentManager.Open(args(0))
        Dim plugin As New EldaZo.cMain
        Dim commands = GetType(EldaZo.cMain).GetMethods().Where(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)() IsNot Nothing).
            ToDictionary(Function(m) m.GetCustomAttribute(Of CommandMethodAttribute)().GlobalName, StringComparer.OrdinalIgnoreCase)
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            Dim command As MethodInfo = Nothing
            If commands.TryGetValue(line.Trim(), command) Then
                Try
                    command.Invoke(plugin, Nothing)
                Catch ex As TargetInvocationException
                    Console.Error.WriteLine(line & ": " & ex.InnerException.Message)
                End Try
            ElseIf line.Trim() <> "" Then
                Console.WriteLine("Unbekannter Befehl: " & line)
            End If
            line = Console.ReadLine()
        End While
        Application.DocumentManager.MdiActiveDocument.Database.SaveAs(args(1))
        Return 0
    End Function

End Module
