' Stand-in for AutoCAD's Autodesk.AutoCAD.Geometry: a CAD system is not rebuilt here, only the types
' and members that EldaZo and stubs/TORTERIO call (see README.md).
Imports System.Globalization

Namespace Autodesk.AutoCAD.Geometry

    Public Structure Point3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            ' Compares exactly, unlike AutoCAD's Point3d equality, which allows for the global
            ' tolerance, so points a rounding error apart are equal there but not here.
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me)
        End Function

        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - X, p.Y - Y, p.Z - Z)
        End Function

        ''' <summary>The stand-in's Plane is always the XY plane at the origin.</summary>
        Public Function Convert2d(plane As Plane) As Point2d
            Return New Point2d(X, Y)
        End Function

        ''' <summary>Reads "x,y" or "x,y,z" with a point as decimal sign, as typed on AutoCAD's command line.</summary>
        Friend Shared Function Parse(text As String) As Point3d
            Dim n = Numbers(text)
            Return New Point3d(n(0), n(1), If(n.Length > 2, n(2), 0))
        End Function

        Friend Shared Function Numbers(text As String) As Double()
            Return text.Split(","c).Select(Function(s) Double.Parse(s, CultureInfo.InvariantCulture)).ToArray()
        End Function

        Friend Shared Function Format(ParamArray values As Double()) As String
            Return String.Join(",", values.Select(Function(v) v.ToString("R", CultureInfo.InvariantCulture)))
        End Function

        Public Overrides Function ToString() As String
            ' Gives "x,y,z" without the parentheses that AutoCAD's Point3d.ToString puts around
            ' the coordinates.
            Return Format(X, Y, Z)
        End Function
    End Structure

    Public Structure Point2d
        Public ReadOnly X As Double, Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub

        Public Overrides Function ToString() As String
            Return Point3d.Format(X, Y)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function Negate() As Vector3d
            Return New Vector3d(-X, -Y, -Z)
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Overrides Function ToString() As String
            Return Point3d.Format(X, Y, Z)
        End Function
    End Structure

    ''' <summary>An affine transform, three rows of four; the default value is the identity.</summary>
    Public Structure Matrix3d
        Private ReadOnly m As Double()

        Friend Sub New(ParamArray m As Double())
            Me.m = m
        End Sub

        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0)
            End Get
        End Property

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d(1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z)
        End Function

        Friend Function Apply(p As Point3d) As Point3d
            Dim a = If(m, Identity.m)
            Return New Point3d(a(0) * p.X + a(1) * p.Y + a(2) * p.Z + a(3),
                               a(4) * p.X + a(5) * p.Y + a(6) * p.Z + a(7),
                               a(8) * p.X + a(9) * p.Y + a(10) * p.Z + a(11))
        End Function
    End Structure

    Public Class Plane
    End Class

End Namespace
