' Captures a drawing block reference's name, insertion position in 3D and 2D, attribute
' collection, layer and handle once, in the constructor, and exposes them as read-only properties.
' Only the wrapped BlockReference can be replaced afterwards, and its setter does not refresh the
' other captured values, so they keep describing the reference passed to the constructor.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Public Class BrandmelderKlassen
    Public Class MelderBlock
        ''' <summary>
        ''' One Plane instance shared by every MelderBlock and used only to turn positions into 2D
        ''' points.
        ''' </summary>
        Private Shared pPlane As New Plane
        Private pBlockName As String
        Private pBlockRef As BlockReference
        Private pPnt2D As Point2d
        Private pPnt3D As Point3d
        Private pAttrColl As AttributeCollection
        Private pLayer As String
        Private pLayerID As ObjectId
        Private pHandle As Handle
        Public Sub New(ByVal BlockRef As BlockReference)
            pBlockName = BlockRef.Name
            pBlockRef = BlockRef
            pPnt3D = BlockRef.Position
            ' The 2D point is the 3D position expressed in that shared plane's coordinates, worked
            ' out once here.
            pPnt2D = BlockRef.Position.Convert2d(pPlane)
            pAttrColl = BlockRef.AttributeCollection
            pLayer = BlockRef.Layer
            pLayerID = BlockRef.LayerId
            pHandle = BlockRef.Handle

        End Sub

        Public ReadOnly Property Name() As String
            Get
                Name = pBlockName
            End Get
        End Property

        Public Property BlockRef() As BlockReference
            Get
                BlockRef = pBlockRef
            End Get
            Set(ByVal BlRef As BlockReference)
                pBlockRef = BlRef
            End Set
        End Property

        Public ReadOnly Property Point3D() As Point3d
            Get
                Point3D = pPnt3D
            End Get
        End Property

        Public ReadOnly Property Point2D() As Point2d
            Get
                Point2D = pPnt2D
            End Get
        End Property

        Public ReadOnly Property AttrColl() As AttributeCollection
            Get
                AttrColl = pAttrColl
            End Get
        End Property

        Public ReadOnly Property Layer() As String
            Get
                Layer = pLayer
            End Get
        End Property

        Public ReadOnly Property LayerID() As ObjectId
            Get
                LayerID = pLayerID
            End Get
        End Property

        Public ReadOnly Property Handle() As Handle
            Get
                Handle = pHandle
            End Get
        End Property
    End Class

End Class
