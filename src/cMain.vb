' Defines AutoCAD commands that edit the active drawing's block references, attributes and layers,
' most of them running only after the cached registration check passes. Interactive commands loop
' on picks, with one transaction per pick, so every finished step is committed before the next
' prompt and Esc only ends the loop. The batch commands read the config blocks or the whole
' drawing inside one transaction and commit once at the end. The numbering commands call ReadCfg
' first, because the layer and attribute settings they use come from a file next to the drawing.
' The class is also its own DrawJig: AttMove sets m_Att2Drag and the cursor fields, and Sampler
' and WorldDraw read them while Editor.Drag runs.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports Lp = TORTERIO.RegUpdate.Registration.Registration
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Public Class cMain
    Inherits DrawJig

    ''' <summary>
    ''' Caches a positive registration result; a False result is not cached, so every later call
    ''' repeats the check.
    ''' </summary>
    Private _isRegistered As Boolean = False
    Private ReadOnly Property IsRegisterd As Boolean
        Get
            If _isRegistered = False Then
                ' The last write time of the running assembly, formatted as yyyyMMdd, is one of
                ' the arguments passed to the check.
                Dim FI As New System.IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
                ' Once this returns True, later reads of the property skip the call entirely.
                _isRegistered = Lp.TORTERIO_isregistered("EldaZo", "55", "1", FI.LastWriteTime.ToString("yyyyMMdd"), False, False, "", False)
            End If
            Return _isRegistered
        End Get
    End Property

    <CommandMethod("LoopUebersicht", CommandFlags.UsePickSet Or CommandFlags.Redraw)>  ' This command method can be called from a script.
    Public Sub GenUebersicht()
        If IsRegisterd Then
            ' False selects the full run of GenerateLinienübersichten; its handling of the flag is
            ' outside this class.
            mLinienUebersichten.GenerateLinienübersichten(Application.DocumentManager.MdiActiveDocument, False)
        End If
    End Sub

    <CommandMethod("LoopUebersichtSingle", CommandFlags.UsePickSet Or CommandFlags.Redraw)>  ' This command method can be called from a script.
    Public Sub GenUebersichtSingle()
        If IsRegisterd Then
            ' Same call as LoopUebersicht but with True, the single variant of the same routine.
            mLinienUebersichten.GenerateLinienübersichten(Application.DocumentManager.MdiActiveDocument, True)
        End If
    End Sub


    <CommandMethod("ChangeBlk", CommandFlags.UsePickSet Or CommandFlags.Redraw)>  ' This command method can be called from a script.
    Public Sub ChangeBlk()
        ' True also copies position, alignment, visibility and layer of each matching attribute,
        ' not just its text.
        ChangeBlkIntern(True)
    End Sub

    <CommandMethod("ChangeBlkoPos", CommandFlags.UsePickSet Or CommandFlags.Redraw)>  ' This command method can be called from a script.
    Public Sub ChangeBlkoPos()
        ' False carries over only the attribute texts; the new attributes stay where the template
        ' block defines them.
        ChangeBlkIntern(False)
    End Sub


    ''' <summary>
    ''' Replaces block references with a new reference of a template block, keeping insertion point,
    ''' layer, scale and rotation. Attribute texts move across by matching tag. The template is
    ''' picked once, then each further pick replaces one block until a pick is cancelled or empty.
    ''' </summary>
    Private Sub ChangeBlkIntern(ByVal copyAttPos As Boolean)

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim doc As Document = Nothing
            Try

                Dim bErg As Boolean = True
                doc = Application.DocumentManager.MdiActiveDocument
                ' The template pick is made once, outside the loop, and its ObjectId is reused for
                ' every replacement.
                Dim NewBlkRef As PromptEntityResult = doc.Editor.GetEntity("Neuen Blocktyp wählen")

                If NewBlkRef.Status = PromptStatus.OK Then

                    While bErg
                        ' The transaction starts before the prompt, so a cancelled pick still
                        ' passes through Commit and Dispose before the loop ends.
                        ta = doc.Database.TransactionManager.StartTransaction
                        Dim DelBlkRef As PromptEntityResult = doc.Editor.GetEntity("Zu ersetzenden Block wählen")
                        If DelBlkRef.Status = PromptStatus.OK Then
                            ' The two trailing arguments skip erased objects and force opening on
                            ' locked layers, so blocks on locked layers can still be replaced.
                            Dim nBlk As Entity = ta.GetObject(NewBlkRef.ObjectId, OpenMode.ForWrite, False, True)
                            Dim dBlk As Entity = ta.GetObject(DelBlkRef.ObjectId, OpenMode.ForWrite, False, True)
                            ' Only when both picks are block references does anything change;
                            ' otherwise the message is written and the loop asks again.
                            If TypeOf nBlk Is BlockReference AndAlso TypeOf dBlk Is BlockReference Then
                                Dim TemplateBlkRef As BlockReference = CType(nBlk, BlockReference)
                                Dim ReplacedBlkRef As BlockReference = CType(dBlk, BlockReference)

                                ' The new reference uses the template's block name but the
                                ' position, layer, scale factors and rotation of the block being
                                ' replaced.
                                Dim BlkId As ObjectId = TORTERIOAcTools.BlockRefInsert(ta, TORTERIOAcTools.getModelSpace(ta, doc.Database, OpenMode.ForWrite), TemplateBlkRef.Name, ReplacedBlkRef.Position, ReplacedBlkRef.LayerId, ReplacedBlkRef.ScaleFactors, ReplacedBlkRef.Rotation, True, TORTERIOMessaging.MsgTypes.All)

                                ' The replaced reference is opened again through the same
                                ' transaction before its attributes are read.
                                ReplacedBlkRef = ta.GetObject(ReplacedBlkRef.Id, OpenMode.ForWrite, False, True)

                                Dim ActuellenBlkRef As BlockReference = ta.GetObject(BlkId, OpenMode.ForWrite, False, True)

                                For Each AofA As ObjectId In ActuellenBlkRef.AttributeCollection
                                    Dim ACAtt As AttributeReference = ta.GetObject(AofA, OpenMode.ForWrite, False, True)
                                    ' Each new attribute is cleared first, so a tag with no match
                                    ' in the old block ends empty instead of keeping its default.
                                    ' Example: template tags A and B, old block A="12": result
                                    ' A="12", B="".
                                    ACAtt.TextString = ""

                                    ' Every old attribute is compared with every new one; if the
                                    ' old block has the same tag twice, the last match wins.
                                    For Each AofR As ObjectId In ReplacedBlkRef.AttributeCollection
                                        Dim RCAtt As AttributeReference = ta.GetObject(AofR, OpenMode.ForWrite, False, True)
                                        If ACAtt.Tag = RCAtt.Tag Then
                                            ACAtt.TextString = RCAtt.TextString
                                            If copyAttPos Then
                                                ACAtt.Position = RCAtt.Position
                                                ' Setting the alignment point can throw for some
                                                ' attribute alignments; the failure is ignored so
                                                ' visibility and layer are still copied.
                                                Try
                                                    If RCAtt.IsDefaultAlignment = False Then
                                                        ACAtt.AlignmentPoint = RCAtt.AlignmentPoint
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                                ACAtt.Visible = RCAtt.Visible
                                                ACAtt.LayerId = RCAtt.LayerId
                                            End If
                                        End If
                                    Next
                                Next

                                ' The old reference is erased only after all attributes are
                                ' copied; a failure before this leaves it in place.
                                ReplacedBlkRef.Erase()
                            Else
                                doc.Editor.WriteMessage("Kein Block gewählt")
                            End If
                        Else
                            bErg = False
                        End If
                        ' Committing per pass keeps each finished replacement even if a later pass
                        ' throws into the Catch.
                        ta.Commit()
                        ta.Dispose()
                        doc.Editor.UpdateScreen()
                    End While
                End If

            Catch ex As Exception
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
            Finally
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                ' Clears the jig's dragged attribute so a later Sampler or WorldDraw call finds
                ' nothing.
                m_Att2Drag = Nothing
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Repeats the pick until it is cancelled or empty, moving each picked entity onto a frozen
    ''' copy of its layer in its own transaction.
    ''' </summary>
    <CommandMethod("FreezeElement", CommandFlags.UsePickSet Or CommandFlags.Redraw)>  ' This command method can be called from a script.
    Public Sub FreezeElement()

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim doc As Document = Nothing
            Try

                Dim bErg As Boolean = True
                doc = Application.DocumentManager.MdiActiveDocument

                While bErg
                    ' The prompt comes before the transaction here, so a cancelled pick leaves no
                    ' transaction open.
                    Dim selRes As PromptEntityResult = doc.Editor.GetEntity("Element zum frieren wählen")
                    If selRes.Status = PromptStatus.OK Then
                        ta = doc.Database.TransactionManager.StartTransaction
                        ' Opened for write even on a locked layer, because FreezeElement assigns a
                        ' new layer to the entity.
                        Dim ent As Entity = ta.GetObject(selRes.ObjectId, OpenMode.ForWrite, False, True)
                        Me.FreezeElement(ent, doc, ta)
                        ta.Commit()
                        ta.Dispose()
                        doc.Editor.UpdateScreen()
                    Else
                        bErg = False
                    End If
                End While

            Catch ex As Exception
                MsgBox("Es ist ein Fehler beim Frieren des Elements aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
            Finally
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                m_Att2Drag = Nothing
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Moves one entity onto a frozen, non-plotting copy of its layer, named with "_FROZEN"
    ''' appended. Example: an entity on "Walls" goes to "Walls_FROZEN". Other entities on the
    ''' original layer stay visible.
    ''' </summary>
    Private Function FreezeElement(ByVal ent As Entity, ByVal doc As Document, ByVal ta As Transaction) As Boolean

        Dim newLay As String = ent.Layer & "_FROZEN"

        'create layer copy
        Dim newLayId As ObjectId = TORTERIOAcTools.createLayerCopy(ta, doc.Database, newLay, ent.LayerId, False)
        ' createLayerCopy returns the id of the layer to use; it is opened for write here so the
        ' flags below can be set.
        Dim newLayRec As LayerTableRecord = ta.GetObject(newLayId, OpenMode.ForWrite, False, True)
        ' Freezing and the no-plot flag act on the whole copied layer, so every entity moved to it
        ' is hidden and left out of plots.
        newLayRec.IsFrozen = True
        newLayRec.IsPlottable = False
        ' The layer is set after the flags, inside the caller's transaction, so nothing changes
        ' unless the caller commits.
        ent.LayerId = newLayId

    End Function

    ''' <summary>
    ''' Writes sheet numbers into target blocks. For each config block it reads, from its
    ''' attributes, which blocks to fill, which number block to read and which viewport layer to
    ''' use. Every unfrozen target whose insertion point lies inside that viewport's view gets the
    ''' number appended. All config blocks share one transaction under one document lock, so an
    ''' exception discards the whole run.
    ''' </summary>
    <CommandMethod("TORTERIO_BlockPlanNum", CommandFlags.UsePickSet Or CommandFlags.Redraw)>  ' This command method can be called from a script.
    Public Sub BlockPlanNum()

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim dLock As DocumentLock = Nothing
        Dim ta As Transaction = Nothing

        Dim ed As Editor = doc.Editor
        Try
            ' The lock and the transaction are held for the whole loop and released in the
            ' Finally.
            dLock = doc.LockDocument
            ta = doc.Database.TransactionManager.StartTransaction

            ' Collects every config block, named by pConfBlkName on any layer ("*"), through the
            ' helper's selection.
            Dim ssetCfg As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, pConfBlkName, pConfBlkLayName, False, False, "")
            Dim CfgCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssetCfg, ta, OpenMode.ForRead)

            ' Each config block stands for one layout and one viewport; several config blocks fill
            ' the same target blocks in turn.
            For Each CfgBlk As BlockReference In CfgCol
                Dim CfgBlkAttrColl As AttributeCollection = CfgBlk.AttributeCollection
                ' Tag names come from the config constants below; the values are read from this
                ' config block's attributes.
                Dim BlknamTarget As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrTargetBlkName)
                Dim BlkLayNamTarget As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrTargetBlkLayName)

                Dim ssetTargetBlk As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, BlknamTarget, BlkLayNamTarget, True, False, "")
                Dim TargetCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssetTargetBlk, ta, OpenMode.ForRead)

                Dim MelderBlks As New List(Of BrandmelderKlassen.MelderBlock)
                For Each GefMldBlk As BlockReference In TargetCol
                    ' A target block is skipped here when its layer is frozen globally;
                    ' viewport-specific freezing is tested later.
                    Dim lay1 As LayerTableRecord = ta.GetObject(GefMldBlk.LayerId, OpenMode.ForRead)
                    If lay1.IsFrozen = False Then
                        MelderBlks.Add(New BrandmelderKlassen.MelderBlock(GefMldBlk))
                    End If
                Next

                ' BlockId is the space that owns the config block; its LayoutId gives the layout.
                ' A config block in model space resolves to the Model layout.
                Dim BTR As BlockTableRecord = ta.GetObject(CfgBlk.BlockId, OpenMode.ForRead) 'BlockTableRecord
                Dim LayoutObj As Layout = ta.GetObject(BTR.LayoutId, OpenMode.ForRead) 'BlockLayout
                Dim LayOutname As String = LayoutObj.LayoutName

                Dim Manager As LayoutManager = LayoutManager.Current
                ' The layout is made current so that the viewport activated in getVPCorners
                ' belongs to the current layout.
                Manager.CurrentLayout = LayOutname

                Dim PlnNumBlk As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrPKBlkName)
                Dim PlnNumBlkLay As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrPKLayName)
                Dim PlnNumAtt As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrPKReadAttr)

                ' Stays empty unless exactly one number block is found; an empty NumTxt is still
                ' written to the targets below.
                Dim NumTxt As String = ""
                ' Filters for block references (DXF "INSERT") of the number block's name that sit
                ' on this layout only.
                Dim AttrFilter(2) As TypedValue
                AttrFilter(0) = New TypedValue(DxfCode.Start, "INSERT")
                AttrFilter(1) = New TypedValue(DxfCode.BlockName, PlnNumBlk)
                AttrFilter(2) = New TypedValue(DxfCode.LayoutName, LayOutname)

                Dim NumBlkSFilter As New SelectionFilter(AttrFilter)
                Dim NumBlkSres As PromptSelectionResult = ed.SelectAll(NumBlkSFilter)
                If NumBlkSres.Status = PromptStatus.OK Then
                    For Each ObjInSSset As SelectedObject In NumBlkSres.Value
                        ' With two or more matches the test fails for every item, so NumTxt is
                        ' left empty instead of taking one of them.
                        If NumBlkSres.Value.Count = 1 Then
                            Dim PlnNumBlkRef As BlockReference = ta.GetObject(ObjInSSset.ObjectId, OpenMode.ForRead)
                            Dim PlnNumBlkRefAttColl As AttributeCollection = PlnNumBlkRef.AttributeCollection
                            NumTxt = TORTERIOAcTools.BlockRefGetAttValue(ta, PlnNumBlkRefAttColl, PlnNumAtt)
                        Else
                        End If
                    Next
                End If

                ' The viewport layer name lets the config block choose one viewport among several
                ' on the same layout.
                Dim VpLayer As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrVPortLayName)
                Dim VPortFilter(2) As TypedValue
                VPortFilter(0) = New TypedValue(DxfCode.Start, "VIEWPORT")
                VPortFilter(1) = New TypedValue(DxfCode.LayerName, VpLayer)
                VPortFilter(2) = New TypedValue(DxfCode.LayoutName, LayOutname)
                Dim VportSFilter As New SelectionFilter(VPortFilter)
                Dim Vportres As PromptSelectionResult = ed.SelectAll(VportSFilter)
                Dim VP As Viewport = Nothing
                If Vportres.Status = PromptStatus.OK Then
                    For Each ObjInVPset As SelectedObject In Vportres.Value
                        ' As with the number block, exactly one matching viewport is required;
                        ' otherwise VP stays Nothing and this config block writes nothing.
                        If Vportres.Value.Count = 1 Then
                            VP = ta.GetObject(ObjInVPset.ObjectId, OpenMode.ForWrite)
                        Else
                        End If
                    Next
                Else
                End If

                'Wir bekommen viewport und Rechtecke

                If VP IsNot Nothing Then

                    ' The corners are model-space points of the viewport's visible area, closed by
                    ' repeating the first point.
                    Dim corners2D As List(Of Point3d) = getVPCorners(doc, VP)
                    'wir haben alpnum blöcke
                    For Each blk2n As BrandmelderKlassen.MelderBlock In MelderBlks
                        ' A block whose layer is frozen only in this viewport is not visible
                        ' there, so it gets no number from this sheet.
                        If VP.IsLayerFrozenInViewport(blk2n.LayerID) = False Then
                            ' Only the insertion point is tested, so a block that sticks out of
                            ' the view but has its point inside still counts.
                            If mMath.PointInArea(blk2n.Point3D, corners2D) > 0 Then ' punkt in der Fläche drin
                                'dann blk2n.block den attributwert schreiben, der im 
                                Dim TargetWriteAtt As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrTargetBlkWriteAttr)

                                Try
                                    ' Targets were opened for read. Upgrading can throw, for
                                    ' example on a locked layer, and the Catch then opens the
                                    ' reference for write with the locked-layer override instead.
                                    If blk2n.BlockRef.IsWriteEnabled = False Then
                                        blk2n.BlockRef.UpgradeOpen()
                                    End If
                                Catch ex As Exception
                                    blk2n.BlockRef = ta.GetObject(blk2n.BlockRef.ObjectId, OpenMode.ForWrite, False, True)
                                End Try

                                ' Reads the present value so numbers from earlier viewports are
                                ' kept rather than overwritten.
                                Dim AttrVal As String = TORTERIOAcTools.BlockRefGetAttValue(ta, blk2n.AttrColl, TargetWriteAtt)

                                Dim newtext As String = ""

                                ' Values are appended with " ; ", so a block seen in several
                                ' viewports collects every sheet number, e.g. "3" and then "3 ;
                                ' 7". Running the command again appends again;
                                ' TORTERIO_BlockPlanNum_Clear empties the attribute.
                                If String.IsNullOrWhiteSpace(AttrVal) Then
                                    newtext = NumTxt
                                Else
                                    newtext = AttrVal & " ; " & NumTxt
                                End If
                                TORTERIOAcTools.BlockRefSetAttValue(ta, blk2n.AttrColl, TargetWriteAtt, newtext, False, False)
                            End If
                        End If
                    Next
                End If
            Next

            ' Only reached when no exception occurred; otherwise Dispose in the Finally drops all
            ' changes of this run.
            ta.Commit()

        Catch ex As Exception
            MsgBox("Es ist ein Fehler beim Schreiben der Plannummern aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
        Finally ' alles am ende mach mal
            If ta IsNot Nothing Then
                ta.Dispose()
                ta = Nothing
            End If
            If dLock IsNot Nothing Then
                dLock.Dispose()
                dLock = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Empties the sheet-number attribute on every target block named by each config block, with no
    ''' viewport, layout or layer-freeze test. It undoes the appending of TORTERIO_BlockPlanNum, in
    ''' one transaction under a document lock.
    ''' </summary>
    <CommandMethod("TORTERIO_BlockPlanNum_Clear", CommandFlags.UsePickSet Or CommandFlags.Redraw)>  ' This command method can be called from a script.
    Public Sub BlockPlanNum_Clear()

        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        Dim ta As Transaction = Nothing
        Dim dLock As DocumentLock = Nothing

        Try
            dLock = doc.LockDocument
            ta = doc.Database.TransactionManager.StartTransaction

            Dim ssetCfg As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, pConfBlkName, pConfBlkLayName, False, False, "")
            Dim CfgCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssetCfg, ta, OpenMode.ForRead)

            For Each CfgBlk As BlockReference In CfgCol
                Dim CfgBlkAttrColl As AttributeCollection = CfgBlk.AttributeCollection
                Dim BlknamTarget As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrTargetBlkName)
                Dim BlkLayNamTarget As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrTargetBlkLayName)

                ' The attribute to clear is the one BlockPlanNum writes, taken from the same
                ' config attribute.
                Dim PlanNumAtt As String = TORTERIOAcTools.BlockRefGetAttValue(ta, CfgBlkAttrColl, pConfBlkAttrTargetBlkWriteAttr)

                Dim ssetTargetBlk As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(ed, BlknamTarget, BlkLayNamTarget, True, False, "")
                Dim TargetCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssetTargetBlk, ta, OpenMode.ForRead)

                For Each GefMldBlk As BlockReference In TargetCol
                    Dim attColl As AttributeCollection = GefMldBlk.AttributeCollection
                    Dim NumAttrVal As String = TORTERIOAcTools.BlockRefGetAttValue(ta, attColl, PlanNumAtt)
                    ' Blocks whose attribute is already blank are neither upgraded nor rewritten,
                    ' so they stay open for read.
                    If String.IsNullOrWhiteSpace(NumAttrVal) = False Then
                        GefMldBlk.UpgradeOpen()
                        ' The collection is fetched again after UpgradeOpen, so the write goes
                        ' through the reference that is now open for write.
                        attColl = GefMldBlk.AttributeCollection
                        TORTERIOAcTools.BlockRefSetAttValue(ta, attColl, PlanNumAtt, "", False, False)
                    End If
                Next
            Next

            ta.Commit()

        Catch ex As Exception
            MsgBox("Es ist ein Fehler beim Löschen der Plannummern aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
        Finally ' alles am ende mach mal
            If ta IsNot Nothing Then
                ta.Dispose()
                ta = Nothing
            End If
            If dLock IsNot Nothing Then
                dLock.Dispose()
                dLock = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the model-space rectangle seen through VPort as five points (lower-left, upper-left,
    ''' upper-right, lower-right, lower-left), turned by the view's twist. As a side effect it
    ''' switches the drawing into model space with VPort active.
    ''' </summary>
    Private Shared Function getVPCorners(ByRef Doc As Document, ByRef VPort As Viewport) As List(Of Point3d)
        Dim ReturnValue As New List(Of Point3d)
        ' The COM document is needed for MSpace, ActivePViewport, Regen and GetVariable, which the
        ' managed Document does not offer here.
        Dim acDoc As Autodesk.AutoCAD.Interop.AcadDocument = AcadVersionSpecific.getAcadDocCOM(Doc, False)

        ' VIEWCTR is reported in UCS coordinates; with the per-viewport UCS off, VPort does not
        ' bring its own UCS when it is activated.
        VPort.UcsPerViewport = False

        ' Paper space is zoomed first. VIEWCTR is read only after switching into model space and
        ' making VPort the active viewport, so it holds the centre of VPort's view and not of the
        ' sheet.
        acDoc.MSpace = False
        acDoc.Application.ZoomExtents()
        Doc.Editor.SwitchToModelSpace()
        acDoc.MSpace = True
        acDoc.ActivePViewport = VPort.AcadObject
        ' Regenerating every viewport makes the view of the newly active viewport current before
        ' VIEWCTR is read.
        acDoc.Regen(Autodesk.AutoCAD.Interop.Common.AcRegenType.acAllViewports)

        ' VIEWCTR comes back as an array of three doubles: X, Y and Z of the view centre.
        Dim viewctr() As Double = acDoc.GetVariable("VIEWCTR")

        Dim VP_Mitte As New Point3d(viewctr(0), viewctr(1), viewctr(2))

        ' The view height is in model units and Width and Height in paper units, so their ratio
        ' scales the width. Example: a 200 x 100 viewport with ViewHeight 50 gives a model width
        ' of 100.
        Dim VP_BreiteV As Double = VPort.Width * (VPort.ViewHeight / VPort.Height)

        ' Z is set to 0 for every corner, so the area test works in the XY plane. Continuing the
        ' example, the corners lie at ±50 in X and ±25 in Y around the centre.
        Dim Datum1 = New Point3d(VP_Mitte.X - VP_BreiteV / 2, VP_Mitte.Y - VPort.ViewHeight / 2, 0)
        Dim Datum2 = New Point3d(VP_Mitte.X + VP_BreiteV / 2, VP_Mitte.Y + VPort.ViewHeight / 2, 0)
        Dim Datum3 = New Point3d(VP_Mitte.X - VP_BreiteV / 2, VP_Mitte.Y + VPort.ViewHeight / 2, 0)
        Dim Datum4 = New Point3d(VP_Mitte.X + VP_BreiteV / 2, VP_Mitte.Y - VPort.ViewHeight / 2, 0)

        ' Each corner is turned about VP_Mitte by the negative twist angle, so the rectangle
        ' follows a twisted view; with no twist nothing moves.
        Datum1 = mMath.RotateVector(VP_Mitte, Datum1, -VPort.TwistAngle)
        Datum2 = mMath.RotateVector(VP_Mitte, Datum2, -VPort.TwistAngle)
        Datum3 = mMath.RotateVector(VP_Mitte, Datum3, -VPort.TwistAngle)
        Datum4 = mMath.RotateVector(VP_Mitte, Datum4, -VPort.TwistAngle)

        ' The points are added in order around the rectangle, not in Datum order, so they form a
        ' ring without crossing edges.
        ReturnValue.Add(Datum1)
        ReturnValue.Add(Datum3)
        ReturnValue.Add(Datum2)
        ReturnValue.Add(Datum4)
        ' The first corner is added again to close the ring for the area test.
        ReturnValue.Add(Datum1)

        Return ReturnValue

    End Function

    <CommandMethod("MldNum", CommandFlags.UsePickSet Or CommandFlags.Redraw)>  ' This command method can be called from a script.
    Public Sub MldNum()
        ' Numbers blocks without touching their layers.
        Brs_Num(False)
    End Sub

    <CommandMethod("MldNumLay", CommandFlags.UsePickSet Or CommandFlags.Redraw)>  ' This command method can be called from a script.
    Public Sub MldNumLay()
        ' Numbers blocks and also moves each numbered block onto the layer for its group.
        Brs_Num(True)
    End Sub
    ''' <summary>
    ''' Returns the id of the layer prefix &amp; number &amp; suffix, creating it if missing. Spaces
    ''' in the number become "_", and the number is cut to the length of MLDNumFormat keeping its
    ''' right end. Example: length 4 gives "12" → "0012" and "12345" → "2345".
    ''' </summary>
    Public Function GetLayer2Num(ByVal doc As Document, ByVal ta As Transaction, ByVal MldNum As String) As ObjectId
        Dim bklayernamepraef As String = My.Settings.MLDLayerPraefix
        Dim bklayernamesuf As String = My.Settings.MLDLayerSuffix
        MldNum = Right("00000aut00000000" & MldNum.Replace(" ", "_"), My.Settings.MLDNumFormat.Length)
        Dim bklayername As String = bklayernamepraef & MldNum & bklayernamesuf

        Dim laytblrec As LayerTableRecord = TORTERIOAcTools.getLayerDef(ta, doc.Database, bklayername, OpenMode.ForRead)
        Dim layerid As ObjectId
        ' A new layer takes the current LayColorNum, and the counter then steps by 10: 11, 21, …
        ' 241, then 251 wraps back to 11. A layer that already exists keeps its color and leaves
        ' the counter alone.
        If laytblrec Is Nothing Then
            layerid = TORTERIOAcTools.createLayer(ta, doc.Database, bklayername, LayColorNum, -1, 0, "", True, True, 0)
            LayColorNum += 10
            If LayColorNum > 250 Then LayColorNum = 11
        Else
            layerid = laytblrec.Id
        End If

        Return layerid

    End Function


    ''' <summary>
    ''' Same naming as GetLayer2Num, padded only with zeros, but with its own color sequence.
    ''' </summary>
    Public Function GetLayer2NumDark(ByVal doc As Document, ByVal ta As Transaction, ByVal MldNum As String) As ObjectId
        Dim bklayernamepraef As String = My.Settings.MLDLayerPraefix
        Dim bklayernamesuf As String = My.Settings.MLDLayerSuffix
        MldNum = Right("0000000000000" & MldNum.Replace(" ", "_"), My.Settings.MLDNumFormat.Length)
        Dim bklayername As String = bklayernamepraef & MldNum & bklayernamesuf

        Dim laytblrec As LayerTableRecord = TORTERIOAcTools.getLayerDef(ta, doc.Database, bklayername, OpenMode.ForRead)
        Dim layerid As ObjectId
        If laytblrec Is Nothing Then
            layerid = TORTERIOAcTools.createLayer(ta, doc.Database, bklayername, LayColorNum, -1, 0, "", True, True, 0)
            ' Moving 11 to 12 before the step puts the dark sequence on 12, 22, … 242. Only the
            ' first layer, if the counter is still 11, gets 11; after 242 the counter wraps to 12.
            If LayColorNum = 11 Then LayColorNum = 12
            LayColorNum += 10
            If LayColorNum > 250 Then LayColorNum = 12
        Else
            layerid = laytblrec.Id
        End If

        Return layerid

    End Function

    ''' <summary>
    ''' Loads settings from a config file with a fixed name in the drawing's folder, overriding
    ''' defaults. Keys are compared case-insensitively, and all errors, including a missing folder,
    ''' are swallowed.
    ''' </summary>
    Private Sub ReadCfg(ByVal doc As Document)

        Try

            ' Prefix and suffix are reset to their defaults first, so a file without these keys
            ' does not inherit another drawing's values. MldLayerDark and the number settings are
            ' not reset.
            My.Settings.MLDLayerPraefix = My.Settings.MLDLayerPraefixSTD
            My.Settings.MLDLayerSuffix = My.Settings.MLDLayerSuffixSTD

            ' For a drawing that was never saved, doc.Name has no folder, so the name is combined
            ' with an empty path and taken relative to the current directory.
            Dim cfgfile As String = IO.Path.Combine(IO.Path.GetDirectoryName(doc.Name), "TORTERIO_BrspTools.Conf")

            If IO.File.Exists(cfgfile) Then
                Dim CfgAllLines() As String = IO.File.ReadAllLines(cfgfile)

                For Each cfgline As String In CfgAllLines
                    ' Only the first "=" separates key from value; any further "=" cuts the value.
                    ' A line without "=" sets nothing, except DARKCOLOR, which needs no value.
                    Dim sep() As String = cfgline.Split("=")
                    ' Keys are not trimmed: "MLDNUMATT = X" yields the key "MLDNUMATT " and sets
                    ' nothing, and values keep any surrounding spaces.
                    If sep.Length < 2 AndAlso sep(0).ToUpper <> "DARKCOLOR" Then Continue For
                    Select Case sep(0).ToUpper
                        Case "MLDLayerPraefix".ToUpper
                            My.Settings.MLDLayerPraefix = sep(1)
                        Case "MLDLayerSuffix".ToUpper
                            My.Settings.MLDLayerSuffix = sep(1)
                        Case "DARKCOLOR".ToUpper
                            ' DARKCOLOR only ever sets the flag to True; nothing in this method
                            ' sets it back to False.
                            My.Settings.MldLayerDark = True
                        Case "MLDNUMATT".ToUpper
                            My.Settings.MLDNumAtt = sep(1)
                        Case "MLDNUMFORMAT".ToUpper
                            My.Settings.MLDNumFormat = sep(1)
                        Case "MLDNUMFORMATEINZEL".ToUpper
                            My.Settings.MLDNumFormatEinzel = sep(1)
                    End Select
                Next

            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Shows the same keyword prompt as Brs_Num and prints the chosen keyword to the debug output.
    ''' </summary>
    <CommandMethod("KeywordTest", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub KeywordTest()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Try
            Dim intOpt As New PromptNestedEntityOptions("Block wählen")
            intOpt.Keywords.Add("+")
            intOpt.Keywords.Add("++")
            intOpt.Keywords.Add("-")
            intOpt.Keywords.Add("--")
            intOpt.Keywords.Add("E")
            intOpt.Keywords.Add("N")
            intOpt.AllowNone = True
            intOpt.AppendKeywordsToMessage = True

            Dim res As PromptNestedEntityResult = doc.Editor.GetNestedEntity(intOpt)

            If res.Status = PromptStatus.Keyword Then
                Debug.Print(res.StringResult)
            End If
        Catch ex As Exception
            Debug.Print("")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Numbers blocks interactively. After a start number like "BMA 12/3", each pick writes
    ''' "prefix, group, /, suffix" into an attribute and raises the suffix. Keywords change the
    ''' group, mark the last numbered item with "E", or end the run. Counters are fields, so the
    ''' next run offers to continue from the same number.
    ''' </summary>
    Public Sub Brs_Num(ByVal SetLayer As Boolean)

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim lock As DocumentLock = Nothing
            Dim doc As Document = Nothing
            Try

                Dim bErg As Boolean = True
                doc = Application.DocumentManager.MdiActiveDocument
                Dim laststoredres As PromptNestedEntityResult = Nothing
                ' Must run first: MLDNumFormatEinzel, the layer prefix, suffix and dark flag used
                ' below come from the config.
                ReadCfg(doc)

                'First Step... get startnumrange
                Dim strnumopt As New PromptStringOptions("Erste Nummer eingeben(" & Num_Praef & Num_Gruppe & "/" & Num_Suff.ToString(My.Settings.MLDNumFormatEinzel) & ")")
                ' Spaces are allowed so a prefix can be entered in front of the group, separated
                ' by its last space.
                strnumopt.AllowSpaces = True
                Dim res As PromptResult = doc.Editor.GetString(strnumopt)
                If res.Status = PromptStatus.OK Then
                    ' An empty answer leaves every counter as it was and still enters the pick
                    ' loop.
                    If res.StringResult <> String.Empty Then
                        ' Example "BMA 12/3": prefix "BMA " (through the last space), group 12,
                        ' group length 2, suffix 3. Without a space before the "/", only the
                        ' suffix is taken and prefix and group stay as they were.
                        If res.StringResult.Contains("/") Then
                            Dim gruppenum As String = res.StringResult.Split("/"c)(0)
                            If gruppenum.Contains(" ") Then
                                Num_Praef = gruppenum.Substring(0, gruppenum.LastIndexOf(" ") + 1)
                                Num_Gruppe = Val(gruppenum.Substring(gruppenum.LastIndexOf(" ")))
                                Num_Gruppe_Len = gruppenum.Substring(gruppenum.LastIndexOf(" ")).Trim.Length
                            End If
                            Num_Suff = Val(res.StringResult.Split("/"c)(1))
                        Else
                            ' Without "/", the suffix restarts at 1. Example "BMA 7": prefix "BMA
                            ' ", group 7, length 1; a plain "7" sets only the group.
                            Dim gruppenum As String = res.StringResult.Split("/"c)(0)
                            If gruppenum.Contains(" ") Then
                                Num_Praef = gruppenum.Substring(0, gruppenum.LastIndexOf(" ") + 1)
                                ' This assignment converts the text to Integer implicitly, unlike
                                ' Val, so non-numeric text after the last space throws and ends
                                ' the command through the Catch.
                                Num_Gruppe = gruppenum.Substring(gruppenum.LastIndexOf(" "))
                                Num_Gruppe_Len = gruppenum.Substring(gruppenum.LastIndexOf(" ")).Trim.Length
                            Else
                                Num_Gruppe = Val(res.StringResult)
                            End If
                            Num_Suff = 1
                        End If
                    End If
                Else
                    bErg = False
                End If
                'Second Step... the loop for selecting amd storing the old value in the attribute.. increment ... etc....
                While bErg
                    ' The prompt always shows the suffix as two digits, while the written text
                    ' uses MLDNumFormatEinzel.
                    Dim selOpt As New PromptNestedEntityOptions("Block wählen(" & Num_Praef & Num_Gruppe & "/" & Num_Suff.ToString("00"))
                    selOpt.Keywords.Add("+")
                    selOpt.Keywords.Add("++")
                    selOpt.Keywords.Add("-")
                    selOpt.Keywords.Add("--")
                    selOpt.Keywords.Add("E")
                    selOpt.Keywords.Add("N")
                    selOpt.AllowNone = True
                    selOpt.AppendKeywordsToMessage = True
                    ' The nested pick returns the innermost entity, so an attribute can be picked
                    ' directly inside its block.
                    Dim selRes As PromptNestedEntityResult = doc.Editor.GetNestedEntity(selOpt)
                    If selRes.Status = PromptStatus.Keyword Then
                        Debug.Print("")
                        ' Every group change first marks the last numbered item with "E", then
                        ' resets the suffix to 1. Example: group 12, "+" gives group 13, suffix 1;
                        ' "--" from 12 gives 2.
                        Select Case selRes.StringResult
                            Case "+"
                                SetLastE(laststoredres, doc)
                                Num_Gruppe += 1
                                Num_Suff = 1

                            Case "++"
                                SetLastE(laststoredres, doc)
                                Num_Gruppe += 10
                                Num_Suff = 1

                            Case "-"
                                SetLastE(laststoredres, doc)
                                Num_Gruppe -= 1
                                Num_Suff = 1

                            Case "--"
                                SetLastE(laststoredres, doc)
                                Num_Gruppe -= 10
                                Num_Suff = 1

                            Case "E"
                                SetLastE(laststoredres, doc)
                                ' Marks the last item and leaves the loop; the counters keep their
                                ' values for the next run.
                                bErg = False

                            Case "N"
                                ' Re-enters the start number without marking the last item. Here,
                                ' text without "/" and without a space changes no group; only the
                                ' suffix is reset to 1.
                                res = doc.Editor.GetString("Erste Nummer eingeben(" & Num_Gruppe & "/" & Num_Suff.ToString("00"))
                                If res.Status = PromptStatus.OK Then
                                    If res.StringResult.Contains("/") Then
                                        Dim gruppenum As String = res.StringResult.Split("/"c)(0)
                                        If gruppenum.Contains(" ") Then
                                            Num_Praef = gruppenum.Substring(0, gruppenum.LastIndexOf(" ") + 1)
                                            Num_Gruppe = Val(gruppenum.Substring(gruppenum.LastIndexOf(" ")))
                                            Num_Gruppe_Len = gruppenum.Substring(gruppenum.LastIndexOf(" ")).Trim.Length
                                        End If
                                        Num_Suff = Val(res.StringResult.Split("/"c)(1))
                                    Else
                                        Dim gruppenum As String = res.StringResult.Split("/"c)(0)
                                        If gruppenum.Contains(" ") Then
                                            Num_Praef = gruppenum.Substring(0, gruppenum.LastIndexOf(" ") + 1)
                                            Num_Gruppe = gruppenum.Substring(gruppenum.LastIndexOf(" "))
                                            Num_Gruppe_Len = gruppenum.Substring(gruppenum.LastIndexOf(" ")).Trim.Length
                                        End If
                                        Num_Suff = 1
                                    End If
                                Else
                                    bErg = False
                                End If

                            ' A keyword result with no text advances to the next group like "+".
                            Case Nothing
                                SetLastE(laststoredres, doc)
                                Num_Gruppe += 1
                                Num_Suff = 1

                        End Select
                    ElseIf selRes.Status = PromptStatus.OK Then
                        ' Each pick gets its own transaction, committed at the end of the pass.
                        ta = doc.TransactionManager.StartTransaction
                        Dim ent As Entity = ta.GetObject(selRes.ObjectId, OpenMode.ForWrite, False, True)
                        ' Stored before writing so the next keyword can append "E" to this item
                        ' through SetLastE.
                        laststoredres = selRes
                        Dim BlkRef As BlockReference = Nothing
                        Dim allowProg As Boolean = True
                        ' A pick that resolves to a block reference itself writes nothing and
                        ' leaves BlkRef empty, so no layer is set either.
                        If TypeOf ent Is BlockReference Then

                        ElseIf TypeOf ent Is AttributeReference Then
                            Dim ap As AttributeReference = CType(ent, AttributeReference)
                            If allowProg Then
                                ' Space(n).Replace gives n zeros as a format. Example: group 5,
                                ' length 2 → "05", giving "BMA 05/3" written with
                                ' MLDNumFormatEinzel. With length 0 the format is empty and the
                                ' group is written unpadded.
                                ap.TextString = Num_Praef & Num_Gruppe.ToString(Space(Num_Gruppe_Len).Replace(" ", "0")) & "/" & Num_Suff.ToString(My.Settings.MLDNumFormatEinzel)
                                Num_Suff += 1
                                ' The attribute's owner is its block reference, which receives the
                                ' group layer below.
                                BlkRef = CType(ta.GetObject(ap.OwnerId, OpenMode.ForWrite, False, True), BlockReference)
                            End If
                        Else
                            ' A pick on geometry inside a block writes into the first attribute of
                            ' the first container in the pick result. A block without attributes
                            ' gets no number but can still get the layer.
                            Dim PCBlkRef As BlockReference = CType(ta.GetObject(selRes.GetContainers(0), OpenMode.ForWrite, False, True), BlockReference)

                            If PCBlkRef.AttributeCollection IsNot Nothing AndAlso PCBlkRef.AttributeCollection.Count > 0 Then
                                If allowProg Then
                                    Dim attrfirst As AttributeReference = CType(ta.GetObject(PCBlkRef.AttributeCollection(0), OpenMode.ForWrite, False, True), AttributeReference)
                                    attrfirst.TextString = Num_Praef & Num_Gruppe.ToString(Space(Num_Gruppe_Len).Replace(" ", "0")) & "/" & Num_Suff.ToString(My.Settings.MLDNumFormatEinzel)
                                    Num_Suff += 1
                                End If
                            End If
                            BlkRef = PCBlkRef

                        End If
                        ' The layer follows the group alone, without the suffix, so every block of
                        ' one group lands on one layer. Example: empty prefix, group 5, length 2,
                        ' MLDNumFormat length 4 → "0005".
                        If SetLayer AndAlso BlkRef IsNot Nothing Then
                            If My.Settings.MldLayerDark Then
                                BlkRef.LayerId = GetLayer2NumDark(doc, ta, Num_Praef & Num_Gruppe.ToString(Space(Num_Gruppe_Len).Replace(" ", "0")))
                            Else
                                BlkRef.LayerId = GetLayer2Num(doc, ta, Num_Praef & Num_Gruppe.ToString(Space(Num_Gruppe_Len).Replace(" ", "0")))
                            End If
                        End If

                        ' Committing here makes each number permanent before the next prompt; the
                        ' nested pick does not need the transaction.
                        ta.Commit()
                        ta.Dispose()
                    Else
                        bErg = False
                    End If
                End While

            Catch ex As Exception
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
            Finally
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
                m_Att2Drag = Nothing
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Appends "E" to the text of the item from res, unless it already ends in "E". Example: "BMA
    ''' 05/3" → "BMA 05/3E". Nothing happens when res is Nothing, which is the case before the first
    ''' pick.
    ''' </summary>
    Private Sub SetLastE(ByVal res As PromptNestedEntityResult, ByVal doc As Document)
        Dim ta As Transaction = Nothing
        Try
            If res IsNot Nothing Then
                ta = doc.TransactionManager.StartTransaction
                ' Reopened by id in a new transaction, because the transaction of the original
                ' pick was already committed and disposed.
                Dim ent As Entity = ta.GetObject(res.ObjectId, OpenMode.ForWrite, False, True)
                If TypeOf ent Is BlockReference Then
                    'wir brauchen Kontrolle, ob der letzte block er war.

                    Dim BlkRef As BlockReference = CType(ent, BlockReference)
                    If BlkRef.AttributeCollection IsNot Nothing AndAlso BlkRef.AttributeCollection.Count > 0 Then
                        Dim attrfirst As AttributeReference = CType(ta.GetObject(BlkRef.AttributeCollection(0), OpenMode.ForWrite, False, True), AttributeReference)
                        If Not attrfirst.TextString.EndsWith("E") Then
                            attrfirst.TextString &= "E"
                        End If
                        ' The suffix is raised here for block and attribute picks but not for
                        ' nested geometry; every caller resets it to 1 afterwards.
                        Num_Suff += 1
                    End If

                ElseIf TypeOf ent Is AttributeReference Then
                    Dim AttrRef As AttributeReference = CType(ent, AttributeReference)
                    If Not AttrRef.TextString.EndsWith("E") Then
                        AttrRef.TextString &= "E"
                    End If
                    Num_Suff += 1
                Else
                    Dim PCBlkRef As BlockReference = CType(ta.GetObject(res.GetContainers(0), OpenMode.ForWrite, False, True), BlockReference)
                    If PCBlkRef.AttributeCollection IsNot Nothing AndAlso PCBlkRef.AttributeCollection.Count > 0 Then
                        Dim attrfirst As AttributeReference = CType(ta.GetObject(PCBlkRef.AttributeCollection(0), OpenMode.ForWrite, False, True), AttributeReference)
                        If Not attrfirst.TextString.EndsWith("E") Then
                            attrfirst.TextString &= "E"
                        End If
                    End If
                End If

                ta.Commit()
                ta.Dispose()
            End If
        Catch ex As Exception
            If ta IsNot Nothing Then
                ta.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' The attribute moved by the jig: AttMove sets it, Sampler moves it and WorldDraw draws it. It
    ''' is set back to Nothing as soon as Drag returns.
    ''' </summary>
    Dim m_Att2Drag As AttributeReference

    ' previousCursorPosition: The position of the jigged object in the
    ' previous sample. This is used to determine the delta of movement.
    Dim m_PreviousCursorPosition As Point3d

    ' currentCursorPosition: The current position of the jigged object in
    ' the current sample.
    Private m_CurrentCursorPosition As Point3d

    ''' <summary>
    ''' Repeats nested attribute picks; each picked attribute follows the cursor until a point is
    ''' given, then the move is committed. Cancel or a pick that is not an attribute ends the loop.
    ''' </summary>
    <CommandMethod("AttMove", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub AttMove()
        If Me.IsRegisterd Then
            Dim ta As Transaction = Nothing
            Dim lock As DocumentLock = Nothing
            Dim doc As Document = Nothing
            Try

                Dim bErg As Boolean = True
                doc = Application.DocumentManager.MdiActiveDocument

                While bErg
                    ta = doc.Database.TransactionManager.StartTransaction
                    Me.m_Att2Drag = Me.GetAttribut(ta, doc)
                    If m_Att2Drag IsNot Nothing Then
                        ' Starting "previous" at the attribute's own position makes the first
                        ' sample move the attribute onto the cursor.
                        m_PreviousCursorPosition = m_Att2Drag.Position
                        ' Nothing gives the default Point3d, the origin, so the first sample
                        ' almost always counts as a move.
                        m_CurrentCursorPosition = Nothing
                        Dim resultStatus As PromptStatus = Application.DocumentManager.MdiActiveDocument.Editor.Drag(Me).Status
                        m_Att2Drag = Nothing
                        ' On cancel the transaction is disposed without commit, so the attribute
                        ' goes back to where it was.
                        If resultStatus = PromptStatus.OK Then
                            ta.Commit()
                            ta.Dispose()
                        Else
                            ta.Dispose()
                            bErg = False
                        End If
                    Else
                        ta.Dispose()
                        bErg = False
                    End If
                End While

            Catch ex As Exception
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
            Finally
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
                m_Att2Drag = Nothing
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Moves every numbered block onto the layer for its group. Every block reference on every
    ''' layer is read, and MLDNumAtt is taken from the config. The text before "/" names the layer,
    ''' e.g. "BMA 05/3" → "BMA 05".
    ''' </summary>
    <CommandMethod("CreateLayerFromBRSNum", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub CreateLayerFromBRSNum()

        If Me.IsRegisterd Then
            Dim ta As Transaction = Nothing
            Dim lock As DocumentLock = Nothing
            Dim doc As Document = Nothing
            Try
                'Wir laden uns eine Selection Set mit allen BRS Blöcken
                doc = Application.DocumentManager.MdiActiveDocument
                ta = doc.TransactionManager.StartTransaction
                ' Must run before MLDNumAtt is read, because the attribute tag can come from the
                ' config file.
                ReadCfg(doc)
                'und arbeiten sie einzeln ab: 
                'Die Nummer kann nach dem / abgeschnitten werden
                'Die Nummer kann nun in Layer geschrieben werden
                Dim ssetBrs As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, "*", "*", True, False, "")
                ' Every block reference is opened for write up front, whether or not it gets a new
                ' layer.
                Dim ColBrs As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ssetBrs, ta, OpenMode.ForWrite)
                For Each oMelder As BlockReference In ColBrs
                    Dim attColl As AttributeCollection = oMelder.AttributeCollection
                    Dim mldnumval As String = TORTERIOAcTools.BlockRefGetAttValue(ta, attColl, My.Settings.MLDNumAtt)
                    ' Blocks with an empty value or without "/" keep their layer.
                    If (Not mldnumval = String.Empty) AndAlso mldnumval.Contains("/") Then
                        Dim BrsNummer As String = mldnumval.Split("/")(0)
                        Dim newLayerId As New ObjectId
                        If My.Settings.MldLayerDark Then
                            ' GetLayer2NumDark or GetLayer2Num turns the group text into the layer
                            ' name and creates the layer if missing.
                            newLayerId = GetLayer2NumDark(doc, ta, BrsNummer)
                        Else
                            newLayerId = GetLayer2Num(doc, ta, BrsNummer)
                        End If
                        oMelder.LayerId = newLayerId
                    End If
                Next

                ta.Commit()

            Catch ex As Exception
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
            Finally
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Converts indexed colors of the number layers into the same colors stored as RGB true colors,
    ''' so they look unchanged. Layers are chosen by the configured prefix.
    ''' </summary>
    <CommandMethod("ConvertLayerToRGB", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub ConvertLayerToRGB()
        If Me.IsRegisterd Then
            Dim ta As Transaction = Nothing
            Dim lock As DocumentLock = Nothing
            Dim doc As Document = Nothing
            Try
                'Wir laden uns eine Selection Set mit allen BRS Blöcken
                doc = Application.DocumentManager.MdiActiveDocument
                ta = doc.TransactionManager.StartTransaction
                ReadCfg(doc)

                Dim layTbl As LayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite, False, True)
                For Each laid In layTbl
                    Dim layrec As LayerTableRecord = ta.GetObject(laid, OpenMode.ForWrite, False, True)
                    ' Case-insensitive prefix match through Like; wildcard characters in the
                    ' prefix such as "*", "?", "#" or "[" work as patterns.
                    If layrec.Name.ToLower Like My.Settings.MLDLayerPraefix.ToLower & "*" Then
                        ' ColorValue gives the displayed RGB of the current color, which is then
                        ' stored back as a true color.
                        Dim arbColor As System.Drawing.Color = Drawing.Color.FromArgb(layrec.Color.ColorValue.R, layrec.Color.ColorValue.G, layrec.Color.ColorValue.B)

                        ' Index 7 is left indexed because it is displayed as black or white
                        ' depending on the background, which a fixed RGB would lose.
                        If Not layrec.Color.ColorIndex = 7 Then
                            layrec.Color = Autodesk.AutoCAD.Colors.Color.FromColor(arbColor)
                        End If
                    End If
                Next

                ta.Commit()

            Catch ex As Exception
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
            Finally
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Color index for the next new number layer, shared by GetLayer2Num, GetLayer2NumDark and
    ''' LayerColors2Light; it starts at 11 and persists between commands.
    ''' </summary>
    Private LayColorNum As Integer = 11
    <CommandMethod("LayerColors2Light", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub LayerColors2Light()
        If Me.IsRegisterd Then
            Dim ta As Transaction = Nothing
            Dim lock As DocumentLock = Nothing
            Dim doc As Document = Nothing
            Try
                'Wir laden uns eine Selection Set mit allen BRS Blöcken
                doc = Application.DocumentManager.MdiActiveDocument
                ta = doc.TransactionManager.StartTransaction
                ReadCfg(doc)

                Dim layTbl As LayerTable = ta.GetObject(doc.Database.LayerTableId, OpenMode.ForWrite, False, True)
                For Each laid In layTbl
                    Dim layrec As LayerTableRecord = ta.GetObject(laid, OpenMode.ForWrite, False, True)
                    If layrec.Name.ToLower Like My.Settings.MLDLayerPraefix.ToLower & "*" Then
                        If layrec.Name.Contains("-") Then
                            ' The counter is raised before use, so with a fresh counter the first
                            ' layer gets 21, not 11.
                            LayColorNum += 10
                            If LayColorNum > 250 Then LayColorNum = 11
                            layrec.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, LayColorNum)
                        End If
                    End If
                Next

                ta.Commit()

            Catch ex As Exception
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
            Finally
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Turns red (index 1) every layer that carries a model-space block reference whose name
    ''' contains "druckknopfmelder", case-insensitive. Other entities on those layers with ByLayer
    ''' color turn red as well.
    ''' </summary>
    <CommandMethod("DKMRed", CommandFlags.UsePickSet Or CommandFlags.Redraw)>
    Public Sub DKMRed()

        If Me.IsRegisterd Then

            Dim ta As Transaction = Nothing
            Dim lock As DocumentLock = Nothing
            Dim doc As Document = Nothing
            Try

                doc = Application.DocumentManager.MdiActiveDocument
                ta = doc.TransactionManager.StartTransaction

                Dim db As Database = doc.Database
                Dim msTbl As BlockTableRecord = TORTERIOAcTools.getModelSpace(ta, db, OpenMode.ForWrite)
                For Each objid In msTbl
                    ' Entities are only read; the change is made on the layer record.
                    Dim obj As Entity = ta.GetObject(objid, OpenMode.ForRead)
                    If TypeOf obj Is BlockReference Then
                        Dim blkRef As BlockReference = CType(obj, BlockReference)
                        If blkRef.Name.ToLower Like "*druckknopfmelder*" Then
                            ' A layer shared by several matching blocks is opened and set again
                            ' for each, with the same result.
                            Dim lay As LayerTableRecord = ta.GetObject(blkRef.LayerId, OpenMode.ForWrite, False, True)
                            lay.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByLayer, 1)

                        End If
                    End If
                Next

                ta.Commit()

            Catch ex As Exception
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
                MsgBox("Es ist ein Fehler beim Verschieben des Attributes aufgetreten." & vbCrLf & vbCrLf & vbCrLf & ex.Message)
            Finally
                If ta IsNot Nothing Then
                    ta.Dispose()
                End If
                If lock IsNot Nothing Then
                    lock.Dispose()
                End If
                m_Att2Drag = Nothing
            End Try

        End If
    End Sub

#Region "utils"

    ''' <summary>
    ''' Prompts for one entity and returns it only if it is a block reference. It returns Nothing on
    ''' cancel, on any other entity type or on any exception.
    ''' </summary>
    Private Function GetBlock(ByVal ta As Transaction, ByVal doc As Document) As BlockReference
        Dim resultBlk As BlockReference = Nothing
        Try

            Dim ent As Entity = SelectElement(doc, ta, "Wählen Sie einen Block aus.")

            If ent IsNot Nothing AndAlso TypeOf ent Is BlockReference Then
                resultBlk = CType(ent, BlockReference)
            End If

        Catch ex As Exception
        Finally
        End Try

        Return resultBlk
    End Function

    ''' <summary>
    ''' Uses a nested pick so an attribute inside a block can be chosen; anything else gives
    ''' Nothing. AttMove treats Nothing as the end of its loop.
    ''' </summary>
    Private Function GetAttribut(ByVal ta As Transaction, ByVal doc As Document) As AttributeReference
        Dim resultAtt As AttributeReference = Nothing
        Try

            Dim ent As Entity = SelectDetailElement(doc, ta, "Wählen Sie ein Attribut aus.")

            If ent IsNot Nothing AndAlso TypeOf ent Is AttributeReference Then
                resultAtt = CType(ent, AttributeReference)
            End If

        Catch ex As Exception
        Finally
        End Try

        Return resultAtt
    End Function

    ''' <summary>
    ''' Returns the picked point. With no point, a missing document or transaction, or an exception,
    ''' it returns the default Point3d, the origin.
    ''' </summary>
    Private Function GetPoint(ByVal doc As Document, ByVal ta As Transaction, Optional ByVal message As String = "Wählen Sie einen Punkt aus.") As Point3d

        Try

            If doc IsNot Nothing And ta IsNot Nothing Then
                ' Focus is moved to the drawing window before prompting, and the command prompt is
                ' posted again afterwards.
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()
                Dim getPointResult As PromptPointResult = doc.Editor.GetPoint(message)
                Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()
                If getPointResult IsNot Nothing Then
                    If getPointResult.Status = PromptStatus.OK Then
                        Return getPointResult.Value
                    End If
                End If
            End If


        Catch ex As Exception
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the full prompt result, so the caller can check Status and keywords; it returns
    ''' Nothing only when doc or ta is missing or an exception occurs.
    ''' </summary>
    Private Function GetPoint(ByVal doc As Document, ByVal ta As Transaction, ByVal options As PromptPointOptions) As PromptPointResult

        Try

            If doc IsNot Nothing And ta IsNot Nothing Then
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()
                Dim getPointResult As PromptPointResult = doc.Editor.GetPoint(options)
                Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()
                Return getPointResult
            End If

        Catch ex As Exception
        Finally
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' A cancelled pick carries the null ObjectId and yields Nothing. A valid pick is opened for
    ''' write in the caller's transaction, even on a locked layer.
    ''' </summary>
    Private Function SelectElement(ByVal doc As Document, ByVal ta As Transaction, Optional ByVal message As String = "Wählen Sie ein Element aus.") As Entity
        Dim resultEnt As Entity = Nothing

        Try

            If doc IsNot Nothing And ta IsNot Nothing Then
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()
                Dim singleElementSelectionResult As PromptEntityResult = doc.Editor.GetEntity(message)
                Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()
                If singleElementSelectionResult.ObjectId <> Nothing Then
                    resultEnt = ta.GetObject(singleElementSelectionResult.ObjectId, OpenMode.ForWrite, False, True)
                End If
            End If

        Catch ex As Exception
        Finally

        End Try

        Return resultEnt
    End Function

    ''' <summary>
    ''' Like SelectElement, but GetNestedEntity returns the innermost entity, e.g. an attribute or a
    ''' line inside a block, instead of the outer block.
    ''' </summary>
    Private Function SelectDetailElement(ByVal doc As Document, ByVal ta As Transaction, Optional ByVal message As String = "Wählen Sie ein Element aus.") As Entity
        Dim resultEnt As Entity = Nothing

        Try

            If doc IsNot Nothing And ta IsNot Nothing Then
                Autodesk.AutoCAD.Internal.Utils.SetFocusToDwgView()
                Dim singleElementSelectionResult As PromptNestedEntityResult = doc.Editor.GetNestedEntity(message)
                Autodesk.AutoCAD.Internal.Utils.PostCommandPrompt()
                If singleElementSelectionResult.ObjectId <> Nothing Then
                    resultEnt = ta.GetObject(singleElementSelectionResult.ObjectId, OpenMode.ForWrite, False, True)
                End If
            End If

        Catch ex As Exception
        Finally

        End Try

        Return resultEnt
    End Function

    ''' <summary>
    ''' Replaces unusable factors by defaultValue: NaN, infinity or zero give 1 by default. Example:
    ''' GetClearDouble(0, 5) = 5, while -2 passes unchanged.
    ''' </summary>
    Private Function GetClearDouble(ByVal doub As Double, Optional ByVal defaultValue As Double = 1) As Double
        Dim result As Double = doub
        If Double.IsNaN(doub) Or Double.IsInfinity(doub) Or doub = 0 Then
            result = defaultValue
        End If

        Return result
    End Function

    ''' <summary>
    ''' Brs_Num counters, kept between runs: group number, zero-padding width of the group (0 means
    ''' none), running suffix and text prefix.
    ''' </summary>
    Dim Num_Gruppe As Integer = 1
    Dim Num_Gruppe_Len As Integer = 0
    Dim Num_Suff As Integer = 1
    Dim Num_Praef As String = ""

    Protected Overrides Function Sampler(ByVal prompts As JigPrompts) As SamplerStatus
        ' Acquire the current cursor position.
        Dim promptResult = prompts.AcquirePoint()

        ' Set the current cursor position in the field.
        m_CurrentCursorPosition = promptResult.Value

        ' The sampler is called even though the cursor hasn't moved.
        ' In order to detect this we compare the current cursor position
        ' with the previous cursor position.
        ' If the cursor has moved we update our jig and return SamplerStatus.OK.
        ' Else, we return SamplerStatus.NoChange.
        If CursorHasMoved() Then
            ' The vector points from the current to the previous position; negating it gives the
            ' cursor's movement. Example: previous (10,10), cursor (12,15) → the attribute moves
            ' by (2,5).
            Dim v As Vector3d = m_CurrentCursorPosition.GetVectorTo(m_PreviousCursorPosition)
            If m_Att2Drag IsNot Nothing Then
                m_Att2Drag.TransformBy(Matrix3d.Displacement(v.Negate))
            End If
            ' Updating the previous position after each move makes every sample apply only the
            ' newest step, not the total.
            m_PreviousCursorPosition = m_CurrentCursorPosition
            Return SamplerStatus.OK
        Else
            Return SamplerStatus.NoChange
        End If
    End Function

    ''' <summary>
    ''' Draws the dragged attribute on every update; returning True tells the jig the drawing is
    ''' done.
    ''' </summary>
    Protected Overrides Function WorldDraw(ByVal draw As WorldDraw) As Boolean
        If m_Att2Drag IsNot Nothing Then
            draw.Geometry.Draw(m_Att2Drag)
        End If

        Return True
    End Function

    Private Function CursorHasMoved() As Boolean
        Return m_CurrentCursorPosition <> m_PreviousCursorPosition
    End Function

    ''' <summary>
    ''' Distance in the XY plane only, ignoring Z. Example: (0,0,5) to (3,4,9) gives 5.
    ''' </summary>
    Private Function Dist2D(ByVal P1 As Point3d, ByVal P2 As Point3d) As Double
        Return Math.Sqrt((P2.X - P1.X) * (P2.X - P1.X) + (P2.Y - P1.Y) * (P2.Y - P1.Y))
    End Function

#End Region

#Region "config"

    ''' <summary>
    ''' Block name of the config blocks read by TORTERIO_BlockPlanNum and its Clear command; the
    ''' remaining constants are tags of attributes on that block.
    ''' </summary>
    Private Const pConfBlkName As String = "Konfig_Block"
    ''' <summary>
    ''' "*" accepts config blocks on any layer.
    ''' </summary>
    Private Const pConfBlkLayName As String = "*"
    Private Const pConfBlkAttrTargetBlkName As String = "BLOCKNAME"
    Private Const pConfBlkAttrTargetBlkLayName As String = "BLOCKLAYERNAME"
    ''' <summary>
    ''' Tag whose value names the attribute on target blocks that receives the sheet numbers.
    ''' </summary>
    Private Const pConfBlkAttrTargetBlkWriteAttr As String = "BLOCK_PLANNUM_ATTR"
    ''' <summary>
    ''' Tag whose value names the layer of the one viewport to read on the config block's layout.
    ''' </summary>
    Private Const pConfBlkAttrVPortLayName As String = "AFLAYERNAME"
    Private Const pConfBlkAttrPKBlkName As String = "PKBLOCKNAME"
    Private Const pConfBlkAttrPKLayName As String = "PKLAYERNAME"
    ''' <summary>
    ''' Tag whose value names the attribute of the number block that holds the sheet number.
    ''' </summary>
    Private Const pConfBlkAttrPKReadAttr As String = "PK_PLANNUM_ATTR"


#End Region

End Class
