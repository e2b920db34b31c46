' Stand-in for AutoCAD's Autodesk.AutoCAD.DatabaseServices: a CAD system is not rebuilt here, only the
' drawing's objects, tables, layouts and transactions that EldaZo and stubs/TORTERIO call (see README.md).
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum DxfCode
        Start = 0
        BlockName = 2
        LayerName = 8
        LayoutName = 410
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject

        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return IsValid AndAlso Obj.IsErased
            End Get
        End Property

        Public ReadOnly Property IsEffectivelyErased As Boolean
            Get
                ' Same as IsErased in this stub, while AutoCAD also reports an object as
                ' effectively erased when an owner above it is erased.
                Return IsErased
            End Get
        End Property

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj Is b.Obj
        End Operator

        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Obj IsNot b.Obj
        End Operator
    End Structure

    Public Structure TypedValue
        Public ReadOnly TypeCode As Integer
        Public ReadOnly Value As Object

        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = typeCode
            Me.Value = value
        End Sub
    End Structure

    Public Class DBObject
        Friend Db As Database
        Friend HandleValue As Long
        Friend Owner As ObjectId
        Friend WriteEnabled As Boolean
        Private _isErased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return _isErased
            End Get
        End Property

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return WriteEnabled
            End Get
        End Property

        Public Sub UpgradeOpen()
            WriteEnabled = True
        End Sub

        Public Sub [Erase]()
            ' Sets the flag even when the object is not open for write, while AutoCAD throws
            ' eNotOpenForWrite then.
            _isErased = True
        End Sub

        ''' <summary>A copy of every field; lists are copied too, so the copy keeps this state.</summary>
        Friend Function Snapshot() As DBObject
            Dim copy = CType(MemberwiseClone(), DBObject)
            For Each f In Fields()
                Dim list = TryCast(f.GetValue(Me), IList)
                If list IsNot Nothing AndAlso Not TypeOf list Is Array Then f.SetValue(copy, Activator.CreateInstance(list.GetType(), list))
            Next
            Return copy
        End Function

        Friend Sub Restore(state As DBObject)
            For Each f In Fields()
                f.SetValue(Me, f.GetValue(state))
            Next
        End Sub

        Private Function Fields() As IEnumerable(Of FieldInfo)
            Dim all As New List(Of FieldInfo)
            Dim t = [GetType]()
            While t IsNot Nothing
                all.AddRange(t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly))
                t = t.BaseType
            End While
            Return all
        End Function
    End Class

    Public Class DBObjectCollection
        Inherits List(Of DBObject)
    End Class

    Public Class Entity
        Inherits DBObject

        Public Property LayerId As ObjectId
        Public Property Visible As Boolean = True

        Public Property Layer As String
            Get
                Return CType(LayerId.Obj, LayerTableRecord).Name
            End Get
            Set(value As String)
                LayerId = Db.Layers(value)
            End Set
        End Property

        Public ReadOnly Property BlockId As ObjectId
            Get
                Return Owner
            End Get
        End Property
    End Class

    ''' <summary>What attribute definitions and attribute references share.</summary>
    Public Class DBText
        Inherits Entity

        Public Property Tag As String = ""
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property IsDefaultAlignment As Boolean = True

        Public Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
            AlignmentPoint = AlignmentPoint.TransformBy(m)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
    End Class

    Public Class AttributeReference
        Inherits DBText
    End Class

    Public Class BlockReference
        Inherits Entity

        Private _blockTableRecord As ObjectId
        Friend Attributes As New List(Of ObjectId)

        Public Property Position As Point3d
        Public Property ScaleFactors As New Scale3d(1)
        Public Property Rotation As Double

        Friend Sub New()
        End Sub

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            _blockTableRecord = blockTableRecord
        End Sub

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return _blockTableRecord
            End Get
        End Property

        ''' <summary>The definition's name; the drawing file names a missing definition, which is then made empty.</summary>
        Public Property Name As String
            Get
                Return CType(_blockTableRecord.Obj, BlockTableRecord).Name
            End Get
            Friend Set(value As String)
                If Not Db.Blocks.Has(value) Then Db.Blocks.Add(New BlockTableRecord With {.Name = value})
                _blockTableRecord = Db.Blocks(value)
            End Set
        End Property

        ''' <summary>Scales, turns about Z, then moves to Position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim c = Math.Cos(Rotation), s = Math.Sin(Rotation), f = ScaleFactors
                Return New Matrix3d(f.X * c, -f.Y * s, 0, Position.X, f.X * s, f.Y * c, 0, Position.Y, 0, 0, f.Z, Position.Z)
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
    End Class

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)

        Private ReadOnly block As BlockReference

        Friend Sub New(block As BlockReference)
            Me.block = block
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return block.Attributes.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return block.Attributes(index)
            End Get
        End Property

        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            block.Db.Add(attribute, block)
            block.Attributes.Add(attribute.ObjectId)
            Return attribute.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return block.Attributes.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Viewport
        Inherits Entity
        Implements Interop.Common.IAcadPViewport

        Friend FrozenLayerIds As New List(Of ObjectId)

        Public Property Width As Double
        Public Property Height As Double
        Public Property ViewHeight As Double
        ''' <summary>The model-space point at the centre of the view.</summary>
        Public Property ViewCenter As Point2d
        Public Property TwistAngle As Double
        Private _ucsPerViewport As Boolean

        ''' <summary>As in AutoCAD, setting it needs the viewport open for write (eNotOpenForWrite).</summary>
        Public Property UcsPerViewport As Boolean
            Get
                Return _ucsPerViewport
            End Get
            Set(value As Boolean)
                If Not WriteEnabled Then Throw New InvalidOperationException("eNotOpenForWrite")
                _ucsPerViewport = value
            End Set
        End Property

        ''' <summary>The names of the layers frozen in this viewport, as the drawing file lists them.</summary>
        Friend Property FrozenLayers As String
            Get
                Return String.Join(",", FrozenLayerIds.Select(Function(id) CType(id.Obj, LayerTableRecord).Name))
            End Get
            Set(value As String)
                FrozenLayerIds = value.Split(","c).Where(Function(n) n <> "").Select(Function(n) Db.Layers(n)).ToList()
            End Set
        End Property

        Public Function IsLayerFrozenInViewport(layerId As ObjectId) As Boolean
            Return FrozenLayerIds.Any(Function(id) id = layerId)
        End Function

        Public ReadOnly Property AcadObject As Object
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject

        Public Property Name As String = ""
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord

        Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
        Public Property IsFrozen As Boolean
        Public Property IsPlottable As Boolean = True
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)

        Public Const ModelSpace As String = "*Model_Space"
        Friend Entities As New List(Of ObjectId)
        Friend Layout As ObjectId

        ''' <summary>The file of an external reference; empty for other blocks.</summary>
        Public Property PathName As String = ""

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return PathName <> ""
            End Get
        End Property

        Public ReadOnly Property LayoutId As ObjectId
            Get
                Return Layout
            End Get
        End Property

        Public Function AppendEntity(entity As Entity) As ObjectId
            Db.Add(entity, Me)
            Entities.Add(entity.ObjectId)
            Return entity.ObjectId
        End Function

        ''' <summary>The entities that are not erased.</summary>
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Where(Function(id) Not id.IsErased).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Records by name, as AutoCAD has them: without regard to case.</summary>
    Public Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend Ids As New List(Of ObjectId)

        Public Function Has(name As String) As Boolean
            Return Find(name).IsValid
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                ' Throws KeyNotFoundException here, while AutoCAD throws its own runtime exception
                ' with the status eKeyNotFound.
                If Not Has(name) Then Throw New KeyNotFoundException(name)
                Return Find(name)
            End Get
        End Property

        Public Function Add(record As SymbolTableRecord) As ObjectId
            ' A name already in the table is added again here, and the table need not be open for
            ' write, while AutoCAD throws eDuplicateRecordName or eNotOpenForWrite.
            Db.Add(record, Me)
            Ids.Add(record.ObjectId)
            Return record.ObjectId
        End Function

        Private Function Find(name As String) As ObjectId
            Return Ids.Find(Function(id) String.Equals(CType(id.Obj, SymbolTableRecord).Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Ids.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class Layout
        Inherits DBObject

        Friend Block As ObjectId

        Public Property LayoutName As String = ""

        Public ReadOnly Property BlockTableRecordId As ObjectId
            Get
                Return Block
            End Get
        End Property

        Public ReadOnly Property AcadObject As Object
            Get
                ' Gives the Layout itself, while AutoCAD gives the layout's COM automation object.
                Return Me
            End Get
        End Property
    End Class

    ''' <summary>The layout dictionary: each entry is a layout's name and its id.</summary>
    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable

        Friend Ids As New List(Of ObjectId)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Yields DictionaryEntry items, while AutoCAD's DBDictionary yields DBDictionaryEntry
            ' items.
            Return Ids.Select(Function(id) New DictionaryEntry(CType(id.Obj, Layout).LayoutName, id)).GetEnumerator()
        End Function
    End Class

    ''' <summary>The current layout of the active document.</summary>
    Public Class LayoutManager
        Public Shared ReadOnly Property Current As New LayoutManager

        Public Property CurrentLayout As String
            Get
                Return Application.DocumentManager.MdiActiveDocument.Database.CurrentLayout
            End Get
            Set(value As String)
                ' Only stores the name, with no check that such a layout exists, while AutoCAD
                ' switches the active document to that layout.
                Application.DocumentManager.MdiActiveDocument.Database.CurrentLayout = value
            End Set
        End Property
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            ' Each call gives an independent Transaction, while AutoCAD nests a transaction
            ' started during another one, so aborting the outer one also undoes committed inner
            ' ones.
            Return New Transaction()
        End Function
    End Class

    ''' <summary>
    ''' Commit keeps the changes. Dispose without Commit gives every object opened here back the state
    ''' it had when first opened here, and erases the objects added here.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        Private ReadOnly opened As New Dictionary(Of DBObject, DBObject)
        Private ReadOnly added As New List(Of DBObject)
        Private ended As Boolean

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            ' forceOpenOnLockedLayer is ignored, while AutoCAD refuses to open an entity on a
            ' locked layer for write unless it is true.
            If Not id.IsValid Then Throw New ArgumentNullException(NameOf(id))
            If id.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
            If Not opened.ContainsKey(id.Obj) Then opened.Add(id.Obj, id.Obj.Snapshot())
            If mode = OpenMode.ForWrite Then id.Obj.UpgradeOpen()
            Return id.Obj
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then added.Add(obj)
        End Sub

        Public Sub Commit()
            [End]()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If ended Then Return
            For Each state In opened
                state.Key.Restore(state.Value)
            Next
            For Each obj In added
                obj.Erase()
            Next
            [End]()
        End Sub

        Private Sub [End]()
            ended = True
            For Each obj In opened.Keys
                obj.WriteEnabled = False
            Next
        End Sub
    End Class

End Namespace
