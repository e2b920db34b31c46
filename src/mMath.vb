Imports Autodesk.AutoCAD.Geometry

Module mMath

    Private Const PI2 As Double = 2 * Math.PI
    Private Const PI2Neg As Double = -PI2
    Private Const PINeg As Double = -Math.PI

    ''' <summary>
    ''' Rotates Varpoint counter-clockwise by Angle (radians) about FixPoint in the XY plane, and Z
    ''' of the result is always 0. Example: (2,1) about (1,1) by PI/2 gives (1,2).
    ''' </summary>
    Public Function RotateVector(ByVal FixPoint As Point3d, ByVal Varpoint As Point3d, ByVal Angle As Double) As Point3d
        Dim ResPoint As New Point3d(Varpoint.X - FixPoint.X, Varpoint.Y - FixPoint.Y, 0)
        Try
            Dim tempX As Double = ResPoint.X
            Dim tempY As Double = ResPoint.Y
            ResPoint = New Point3d(tempX * Math.Cos(Angle) - tempY * Math.Sin(Angle), tempX * Math.Sin(Angle) + tempY * Math.Cos(Angle), 0)
            ResPoint = New Point3d(ResPoint.X + FixPoint.X, ResPoint.Y + FixPoint.Y, 0)
        Catch ex As System.Exception

        End Try
        Return ResPoint
    End Function

    '------------------------------------------------------------------------
    ' Sums the angles between the vertices as seen from the point and tests
    ' if this point is inside the polygon: a point is in an area if the sum
    ' of the angles equals a multiple of +/- 360 degree
    '
    ' Returns 1 if the point is inside
    ' Returns 0 if the point is outside
    '------------------------------------------------------------------------
    Public Function PointInArea(ByVal tPoint As Point3d, ByVal Vertizes As List(Of Point3d)) As Integer 'tPoint = Point which should be tested, Vertizes = polygon vertices
        Dim TotalAngle As Double = 0.0
        Dim i As Integer = 0
        Dim DifAngle As Double 'DifAngle = angle of the next vertex - angle of the previous vertex
        Dim corDifAngle As Double 'corDifAngle = Korrektur von DifAngle
        'erste Winkeleinheit zweier Vertizen
        Dim FirstAngle As Double = AngleFromXAxis(tPoint, Vertizes(0))
        Dim SecondAngle As Double = FirstAngle

        'restliche Winkeleinheit zweier Vertizen zu einem Winkel aufsummieren
        Dim StartAngle As Double
        For i = 0 To Vertizes.Count - 2 Step 1
            StartAngle = SecondAngle
            SecondAngle = AngleFromXAxis(tPoint, Vertizes(i + 1))
            'Differenzwinkel werden auf den Bereich -PI bis PI korrigiert
            DifAngle = SecondAngle - StartAngle
            corDifAngle = DifAngle
            ' Folds each step into (-PI, PI] so it measures the shorter turn between two
            ' neighbouring vertices. Example: 0.1 to 6.2 becomes about -0.18, not +6.1.
            If (corDifAngle <= PINeg) Then corDifAngle += PI2 Else If (corDifAngle > Math.PI) Then corDifAngle += PI2Neg
            TotalAngle += corDifAngle
        Next 'loop durch Angles
        'Correct last and first value && sum the last angle to the TotalAngle
        DifAngle = FirstAngle - SecondAngle
        ' Closing step from the last vertex back to the first. A repeated first vertex adds 0
        ' here.
        corDifAngle = DifAngle
        If (corDifAngle <= PINeg) Then corDifAngle += PI2 Else If (corDifAngle > Math.PI) Then corDifAngle -= PI2
        TotalAngle += corDifAngle

        'Angle to PI factor
        TotalAngle /= Math.PI
        'Now check if TotalAngle is a multiple of 2*PI, if yes, point lies inside
        If Math.Abs(TotalAngle) < 0.0001 Then Return 0
        ' Even multiples of PI count as inside, so a polygon winding twice (factor 4) also returns
        ' 1. Example: four steps of PI/2 give 2.
        If (Math.Abs(Math.Round(TotalAngle, 6)) Mod 2) < 0.0001 Then Return 1 'PI Factor, check for even value
        Return 0
    End Function

    ''' <summary>
    ''' Returns an angle in [0, 2*PI). A point straight along +X, or equal to p1, falls through
    ''' every branch and returns 0.
    ''' </summary>
    Public Function AngleFromXAxis(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
        Dim Angle As Double
        Dim helpAngle As Double
        Dim DifX As Double = p2.X - p1.X
        Dim DifY As Double = p2.Y - p1.Y
        If Not DifX = 0 Then helpAngle = Math.Atan(DifY / DifX)

        If DifX < 0 AndAlso DifY > 0 Then
            Angle = helpAngle + Math.PI
        ElseIf DifX < 0 AndAlso DifY < 0 Then
            Angle = helpAngle + Math.PI
        ElseIf DifX > 0 AndAlso DifY < 0 Then
            ' Fourth quadrant: Atan is negative here, so 2*PI is added to keep the range positive.
            Angle = helpAngle + PI2
        ElseIf DifX > 0 AndAlso DifY > 0 Then
            Angle = helpAngle
        ElseIf DifX = 0 AndAlso DifY > 0 Then
            Angle = Math.PI / 2
        ElseIf DifX = 0 AndAlso DifY < 0 Then
            Angle = Math.PI * 1.5
        ElseIf DifY = 0 AndAlso DifX < 0 Then
            Angle = Math.PI
        End If
        Return (Angle)
    End Function

End Module
