' Stand-in: a working replacement of the maker's helper library TORTERIO, written from EldaZo's calls
' and doing that work on stubs/AutoCAD. Arguments that EldaZo passes and this replacement has no use
' for are taken as "unused". See README.md.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Namespace TORTERIOAcadConn

    Public Class TORTERIOAcTools

        ''' <summary>The block references of those names (patterns) on those layers; Nothing when none is found.</summary>
        Public Shared Function getSelectionSet_ByBlockNames(ed As Editor, blockNames As String, layerNames As String, modelSpaceOnly As Boolean, ParamArray unused As Object()) As SelectionSet
            Return SelectAll(ed, "INSERT", blockNames, layerNames, If(modelSpaceOnly, "Model", Nothing))
        End Function

        ''' <summary>Entities of that type (Nothing: any type) on those layers; Nothing when none is found.</summary>
        Public Shared Function getSelectionSet_ByObjectType(ed As Editor, objectType As String, layerNames As String, modelSpaceOnly As Boolean, ParamArray unused As Object()) As SelectionSet
            Return SelectAll(ed, objectType, Nothing, layerNames, If(modelSpaceOnly, "Model", Nothing))
        End Function

        Public Shared Function getSelectionSet_ByObjectTypeLayout(ed As Editor, objectType As String, layerNames As String, layoutName As String, ParamArray unused As Object()) As SelectionSet
            Return SelectAll(ed, objectType, Nothing, layerNames, layoutName)
        End Function

        Private Shared Function SelectAll(ed As Editor, objectType As String, blockNames As String, layerNames As String, layoutName As String) As SelectionSet
            Dim filter As New List(Of TypedValue) From {New TypedValue(DxfCode.LayerName, layerNames)}
            If objectType IsNot Nothing Then filter.Add(New TypedValue(DxfCode.Start, objectType))
            If blockNames IsNot Nothing Then filter.Add(New TypedValue(DxfCode.BlockName, blockNames))
            If layoutName IsNot Nothing Then filter.Add(New TypedValue(DxfCode.LayoutName, layoutName))
            Dim result = ed.SelectAll(New SelectionFilter(filter.ToArray()))
            Return If(result.Status = PromptStatus.OK, result.Value, Nothing)
        End Function

        Public Shared Function SelectionSet_to_DBObjectCollection(ss As SelectionSet, ta As Transaction, mode As OpenMode) As DBObjectCollection
            Dim objects As New DBObjectCollection
            If ss IsNot Nothing Then objects.AddRange(ss.GetObjectIds().Select(Function(id) ta.GetObject(id, mode, False, True)))
            Return objects
        End Function

        ''' <summary>The text of the attribute with that tag (any case); "" when there is none.</summary>
        Public Shared Function BlockRefGetAttValue(ta As Transaction, attColl As AttributeCollection, tag As String) As String
            Dim attribute = FindAttribute(ta, attColl, tag, OpenMode.ForRead)
            Return If(attribute Is Nothing, "", attribute.TextString)
        End Function

        Public Shared Sub BlockRefSetAttValue(ta As Transaction, attColl As AttributeCollection, tag As String, value As String, ParamArray unused As Object())
            Dim attribute = FindAttribute(ta, attColl, tag, OpenMode.ForWrite)
            If attribute IsNot Nothing Then attribute.TextString = value
        End Sub

        Private Shared Function FindAttribute(ta As Transaction, attColl As AttributeCollection, tag As String, mode As OpenMode) As AttributeReference
            If attColl Is Nothing Then Return Nothing
            Return attColl.Select(Function(id) CType(ta.GetObject(id, mode, False, True), AttributeReference)).
                FirstOrDefault(Function(a) String.Equals(a.Tag, tag, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Shared Function getModelSpace(ta As Transaction, db As Database, mode As OpenMode) As BlockTableRecord
            Dim blocks = CType(ta.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(ta.GetObject(blocks(BlockTableRecord.ModelSpace), mode), BlockTableRecord)
        End Function

        Public Shared Function getBlockDef(ta As Transaction, blkRef As BlockReference, mode As OpenMode, ParamArray unused As Object()) As BlockTableRecord
            Return CType(ta.GetObject(blkRef.BlockTableRecord, mode), BlockTableRecord)
        End Function

        ''' <summary>The layer of that name; Nothing when the drawing has none.</summary>
        Public Shared Function getLayerDef(ta As Transaction, db As Database, name As String, mode As OpenMode) As LayerTableRecord
            Dim layers = CType(ta.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
            If Not layers.Has(name) Then Return Nothing
            Return CType(ta.GetObject(layers(name), mode), LayerTableRecord)
        End Function

        ''' <summary>The layer of that name; when there is none, a new one of that colour index.</summary>
        Public Shared Function createLayer(ta As Transaction, db As Database, name As String, colorIndex As Short, ParamArray unused As Object()) As ObjectId
            Return AddLayer(ta, db, New LayerTableRecord With {.Name = name, .Color = Color.FromColorIndex(ColorMethod.ByAci, colorIndex)})
        End Function

        ''' <summary>The layer of that name; when there is none, a copy of the source layer under that name.</summary>
        Public Shared Function createLayerCopy(ta As Transaction, db As Database, newName As String, sourceLayerId As ObjectId, ParamArray unused As Object()) As ObjectId
            Dim source = CType(ta.GetObject(sourceLayerId, OpenMode.ForRead), LayerTableRecord)
            Return AddLayer(ta, db, New LayerTableRecord With {.Name = newName, .Color = source.Color, .IsFrozen = source.IsFrozen, .IsPlottable = source.IsPlottable})
        End Function

        Private Shared Function AddLayer(ta As Transaction, db As Database, layer As LayerTableRecord) As ObjectId
            Dim layers = CType(ta.GetObject(db.LayerTableId, OpenMode.ForWrite), LayerTable)
            If layers.Has(layer.Name) Then Return layers(layer.Name)
            layers.Add(layer)
            ta.AddNewlyCreatedDBObject(layer, True)
            Return layer.ObjectId
        End Function

        ''' <summary>
        ''' A new reference in that space, with attribute references made from the definition's attribute
        ''' definitions. A name with a folder or an extension is inserted under its bare file name; when
        ''' the drawing has no such block, its definition is read from that file.
        ''' </summary>
        Public Shared Function BlockRefInsert(ta As Transaction, space As BlockTableRecord, blockName As String, position As Point3d, layerId As ObjectId, scale As Scale3d, rotation As Double, ParamArray unused As Object()) As ObjectId
            Dim db = space.Database
            Dim name = IO.Path.GetFileNameWithoutExtension(blockName)
            Dim blocks = CType(ta.GetObject(db.BlockTableId, OpenMode.ForWrite), BlockTable)
            If Not blocks.Has(name) Then
                Using file As New Database(False, True)
                    file.ReadDwgFile(blockName, IO.FileShare.Read, False, "")
                    db.Insert(name, file, False)
                End Using
            End If
            Dim definition = CType(ta.GetObject(blocks(name), OpenMode.ForRead), BlockTableRecord)
            Dim block As New BlockReference(position, definition.ObjectId) With {.LayerId = layerId, .ScaleFactors = scale, .Rotation = rotation}
            space.AppendEntity(block)
            ta.AddNewlyCreatedDBObject(block, True)
            For Each attDef In definition.Select(Function(id) ta.GetObject(id, OpenMode.ForRead)).OfType(Of AttributeDefinition)()
                Dim attribute As New AttributeReference With {.Tag = attDef.Tag, .TextString = attDef.TextString, .Position = attDef.Position,
                    .AlignmentPoint = attDef.AlignmentPoint, .IsDefaultAlignment = attDef.IsDefaultAlignment, .Visible = attDef.Visible, .LayerId = attDef.LayerId}
                attribute.TransformBy(block.BlockTransform)
                block.AttributeCollection.AppendAttribute(attribute)
                ta.AddNewlyCreatedDBObject(attribute, True)
            Next
            Return block.ObjectId
        End Function
    End Class

    Public Class AcadVersionSpecific
        Public Shared Function getAcadDocCOM(doc As Document, ParamArray unused As Object()) As Autodesk.AutoCAD.Interop.AcadDocument
            Return New Autodesk.AutoCAD.Interop.AcadDocument(doc)
        End Function
    End Class

End Namespace

Namespace TORTERIOTools

    Public Class TORTERIOMessaging
        Public Enum MsgTypes
            Standard
            All
        End Enum

        ''' <summary>Writes the title and the exception's message to standard error.</summary>
        Public Shared Sub MessageAdd2(title As String, ex As Exception, type As MsgTypes, ParamArray unused As Object())
            Console.Error.WriteLine(title & ": " & ex.Message)
        End Sub
    End Class

End Namespace

Namespace RegUpdate.Registration

    ''' <summary>The licence server's stand-in: it always refuses. No key, switch, setting or date passes it.</summary>
    Public Class Registration
        Public Shared Function TORTERIO_isregistered(ParamArray request As Object()) As Boolean
            Return False
        End Function
    End Class

End Namespace
