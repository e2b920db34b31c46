' Stand-in for AutoCAD's Database: a CAD system is not rebuilt here. A drawing is kept in memory and
' read from and written to one plain XML format of the stand-in's own, described in README.md.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Class Database
        Implements IDisposable

        Private Shared ReadOnly Stored As Type() = {GetType(String), GetType(Double), GetType(Boolean), GetType(Point3d), GetType(Point2d), GetType(Scale3d), GetType(Color)}
        Private ReadOnly objects As New Dictionary(Of Long, DBObject)
        Private handSeed As Long = 1
        Friend ReadOnly Layers As New LayerTable
        Friend ReadOnly Blocks As New BlockTable
        Friend ReadOnly Layouts As New DBDictionary
        Friend CurrentLayout As String = "Model"

        Public ReadOnly Property TransactionManager As New TransactionManager

        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            ' noDocument is ignored in this stub, while in AutoCAD a true value keeps the new
            ' database from being tied to the current document.
            Layers.Db = Me
            Blocks.Db = Me
            Layouts.Db = Me
            If buildDefaultDrawing Then Complete()
        End Sub

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return Layers.ObjectId
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return Blocks.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return Layouts.ObjectId
            End Get
        End Property

        ''' <summary>Gives the object its owner and, unless it has one, the next handle.</summary>
        Friend Sub Add(obj As DBObject, owner As DBObject)
            obj.Db = Me
            obj.Owner = owner.ObjectId
            If obj.HandleValue = 0 Then
                obj.HandleValue = handSeed
                handSeed += 1
            End If
            objects(obj.HandleValue) = obj
        End Sub

        ''' <summary>The entity with that hexadecimal handle, or Nothing when there is none or it is erased.</summary>
        Friend Function FindEntity(handle As String) As Entity
            Dim value As Long
            Dim obj As DBObject = Nothing
            If Long.TryParse(handle, NumberStyles.HexNumber, CultureInfo.InvariantCulture, value) AndAlso objects.TryGetValue(value, obj) AndAlso Not obj.IsErased Then Return TryCast(obj, Entity)
            Return Nothing
        End Function

        Friend Function LayoutByName(name As String) As Layout
            Return Layouts.Ids.Select(Function(id) CType(id.Obj, Layout)).FirstOrDefault(Function(l) String.Equals(l.LayoutName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Private Sub AddLayout(layout As Layout)
            Dim isModel = String.Equals(layout.LayoutName, "Model", StringComparison.OrdinalIgnoreCase)
            Dim space As New BlockTableRecord With {.Name = If(isModel, BlockTableRecord.ModelSpace, "*Paper_Space" & Layouts.Ids.Count)}
            Blocks.Add(space)
            Add(layout, Layouts)
            Layouts.Ids.Add(layout.ObjectId)
            layout.Block = space.ObjectId
            space.Layout = layout.ObjectId
        End Sub

        ''' <summary>Layer "0" and the layout "Model" are always there; an entity without a layer is on "0".</summary>
        Private Sub Complete()
            If Not Layers.Has("0") Then Layers.Add(New LayerTableRecord With {.Name = "0"})
            If LayoutByName("Model") Is Nothing Then AddLayout(New Layout With {.LayoutName = "Model"})
            For Each entity In objects.Values.OfType(Of Entity)().Where(Function(e) Not e.LayerId.IsValid)
                entity.LayerId = Layers("0")
            Next
        End Sub

        ''' <summary>
        ''' Reads layers, block definitions (with their entities) and layouts (with the entities of their
        ''' space; block references with their attribute references). Handles are kept; objects without
        ''' one are counted on from the highest.
        ''' </summary>
        Public Sub ReadDwgFile(fileName As String, mode As FileShare, allowCPConversion As Boolean, password As String)
            ' mode, allowCPConversion and password are ignored in this stub, while AutoCAD's
            ' ReadDwgFile uses them for file sharing, code-page conversion and encrypted drawings.
            Dim root As XElement
            Using stream = File.OpenRead(fileName)
                root = XElement.Load(stream)
            End Using
            For Each handle In root.Descendants().Attributes("Handle")
                handSeed = Math.Max(handSeed, Convert.ToInt64(handle.Value, 16) + 1)
            Next
            CurrentLayout = If(root.@CurrentLayout, CurrentLayout)
            For Each el In root.Elements()
                Dim obj = Read(el)
                If TypeOf obj Is LayerTableRecord Then
                    Layers.Add(CType(obj, LayerTableRecord))
                ElseIf TypeOf obj Is Layout Then
                    AddLayout(CType(obj, Layout))
                Else
                    Blocks.Add(CType(obj, BlockTableRecord))
                End If
                Dim space = TryCast(If(TypeOf obj Is Layout, CType(obj, Layout).Block.Obj, obj), BlockTableRecord)
                For Each child In el.Elements()
                    Dim entity = Read(child)
                    space.AppendEntity(CType(entity, Entity))
                    For Each attribute In child.Elements()
                        CType(entity, BlockReference).AttributeCollection.AppendAttribute(CType(Read(attribute), AttributeReference))
                    Next
                Next
            Next
            Complete()
        End Sub

        Public Sub SaveAs(fileName As String)
            Dim root = <Database CurrentLayout=<%= CurrentLayout %>/>
            root.Add(Layers.Ids.Select(Function(id) Write(id.Obj, Nothing)))
            root.Add(Blocks.Ids.Select(Function(id) CType(id.Obj, BlockTableRecord)).Where(Function(b) Not b.Layout.IsValid).Select(Function(b) Write(b, b)))
            root.Add(Layouts.Ids.Select(Function(id) Write(id.Obj, CType(CType(id.Obj, Layout).Block.Obj, BlockTableRecord))))
            root.Save(fileName)
        End Sub

        ''' <summary>Makes a block definition of the other drawing's model space, as AutoCAD inserts a drawing file.</summary>
        Public Function Insert(blockName As String, dataBase As Database, preserveSourceDatabase As Boolean) As ObjectId
            ' preserveSourceDatabase is ignored here, while in AutoCAD false lets the source
            ' database be changed. This stub copies only the model-space entities and the layers
            ' they are on, where AutoCAD deep-clones everything those entities refer to.
            Dim block As New BlockTableRecord With {.Name = blockName}
            Blocks.Add(block)
            For Each id In CType(dataBase.Blocks(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
                Dim source = CType(id.Obj, Entity)
                Dim copy = CType(source.Snapshot(), Entity)
                copy.HandleValue = 0
                If Not Layers.Has(source.Layer) Then Layers.Add(New LayerTableRecord With {.Name = source.Layer, .Color = CType(source.LayerId.Obj, LayerTableRecord).Color})
                copy.LayerId = Layers(source.Layer)
                block.AppendEntity(copy)
            Next
            Return block.ObjectId
        End Function

        ''' <summary>
        ''' Does nothing in this stub, while AutoCAD's Database.Dispose releases the underlying
        ''' drawing database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>The properties a file holds: those that can be set and are of a type it can write.</summary>
        Private Shared Function StoredProperties(type As Type) As IEnumerable(Of PropertyInfo)
            Return type.GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).
                Where(Function(p) p.GetSetMethod(True) IsNot Nothing AndAlso Stored.Contains(p.PropertyType))
        End Function

        Private Function Read(el As XElement) As DBObject
            Dim type = System.Type.GetType(GetType(DBObject).Namespace & "." & el.Name.LocalName, True)
            Dim obj = CType(Activator.CreateInstance(type, True), DBObject)
            obj.Db = Me
            obj.WriteEnabled = True
            For Each attribute In el.Attributes()
                If attribute.Name = "Handle" Then
                    obj.HandleValue = Convert.ToInt64(attribute.Value, 16)
                Else
                    Dim p = StoredProperties(type).First(Function(x) x.Name = attribute.Name.LocalName)
                    p.SetValue(obj, FromText(p.PropertyType, attribute.Value))
                End If
            Next
            obj.WriteEnabled = False
            Return obj
        End Function

        Private Shared Function Write(obj As DBObject, children As IEnumerable(Of ObjectId)) As XElement
            Dim el As New XElement(obj.GetType().Name, New XAttribute("Handle", obj.Handle.ToString()))
            For Each p In StoredProperties(obj.GetType())
                Dim value = p.GetValue(obj)
                If value IsNot Nothing Then el.Add(New XAttribute(p.Name, ToText(value)))
            Next
            If children IsNot Nothing Then el.Add(children.Select(Function(id) Write(id.Obj, TryCast(id.Obj, BlockReference)?.Attributes)))
            Return el
        End Function

        ''' <summary>Numbers with a point as decimal sign, points as "x,y,z", a colour as its index or "red,green,blue".</summary>
        Private Shared Function ToText(value As Object) As String
            If TypeOf value Is Double Then Return CDbl(value).ToString("R", CultureInfo.InvariantCulture)
            Dim c = TryCast(value, Color)
            If c Is Nothing Then Return value.ToString()
            If c.ColorMethod = ColorMethod.ByColor Then Return String.Join(",", c.ColorValue.R, c.ColorValue.G, c.ColorValue.B)
            Return c.ColorIndex.ToString(CultureInfo.InvariantCulture)
        End Function

        Private Shared Function FromText(type As Type, text As String) As Object
            If type Is GetType(String) Then Return text
            If type Is GetType(Boolean) Then Return Boolean.Parse(text)
            Dim n = Point3d.Numbers(text)
            If type Is GetType(Double) Then Return n(0)
            If type Is GetType(Point3d) Then Return Point3d.Parse(text)
            If type Is GetType(Point2d) Then Return New Point2d(n(0), n(1))
            If type Is GetType(Scale3d) Then Return New Scale3d(n(0), n(1), n(2))
            If n.Length = 1 Then Return Color.FromColorIndex(ColorMethod.ByAci, CShort(n(0)))
            Return Color.FromColor(System.Drawing.Color.FromArgb(CInt(n(0)), CInt(n(1)), CInt(n(2))))
        End Function
    End Class

End Namespace
