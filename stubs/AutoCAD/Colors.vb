' Stand-in for AutoCAD's Autodesk.AutoCAD.Colors: a CAD system is not rebuilt here, only the colour
' that layers carry, with the AutoCAD Color Index palette as README.md describes it.
Namespace Autodesk.AutoCAD.Colors

    Public Enum ColorMethod
        ByLayer
        ByAci
        ByColor
    End Enum

    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod
        Public ReadOnly Property ColorIndex As Short
        Public ReadOnly Property ColorValue As System.Drawing.Color

        Private Sub New(method As ColorMethod, index As Short, value As System.Drawing.Color)
            ColorMethod = method
            ColorIndex = index
            ColorValue = value
        End Sub

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            Return New Color(method, index, Palette(index))
        End Function

        ''' <summary>A true colour; its ColorIndex is -1.</summary>
        Public Shared Function FromColor(value As System.Drawing.Color) As Color
            Return New Color(ColorMethod.ByColor, -1, value)
        End Function

        ''' <summary>
        ''' 1 to 9 are the named colours; 10 to 249 step the hue by 15 degrees every ten indexes, the
        ''' last digit picks the value (even: full saturation, odd: half); 250 to 255 are greys.
        ''' </summary>
        Private Shared Function Palette(index As Integer) As System.Drawing.Color
            Dim named = {&HFF0000, &HFFFF00, &HFF00, &HFFFF, &HFF, &HFF00FF, &HFFFFFF, &H808080, &HC0C0C0}
            Select Case index
                Case 1 To 9
                    Return System.Drawing.Color.FromArgb(255, System.Drawing.Color.FromArgb(named(index - 1)))
                Case 250 To 255
                    Dim grey = New Integer() {51, 91, 132, 173, 214, 255}(index - 250)
                    Return System.Drawing.Color.FromArgb(grey, grey, grey)
                Case 10 To 249
                    Dim v As Double = New Double() {255, 165, 127, 76, 38}((index Mod 10) \ 2)
                    Dim s As Double = If(index Mod 2 = 0, 1, 0.5)
                    Dim h As Double = (index \ 10 - 1) * 15 / 60
                    Dim sector = CInt(Math.Floor(h))
                    Dim f = h - sector
                    Dim p = v * (1 - s), q = v * (1 - s * f), t = v * (1 - s * (1 - f))
                    Dim rgb = New Double()() {({v, t, p}), ({q, v, p}), ({p, v, t}), ({p, q, v}), ({t, p, v}), ({v, p, q})}(sector)
                    Return System.Drawing.Color.FromArgb(CInt(Math.Floor(rgb(0))), CInt(Math.Floor(rgb(1))), CInt(Math.Floor(rgb(2))))
            End Select
            Return System.Drawing.Color.Black
        End Function
    End Class

End Namespace
