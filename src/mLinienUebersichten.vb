' Rebuilds line-overview blocks on AutoCAD paper-space layouts from configuration blocks placed on
' each layout. GenerateLinienübersichten first erases the overview blocks that earlier runs left,
' then collects every block reference in the drawing and in its external references as MldBlock
' objects. For each viewport on a configured layer, it keeps the blocks whose position lies inside
' the viewport's model-space outline, reads a line number from an attribute of each, and inserts
' one sorted grid of overview blocks into the layout. The xref databases and their transactions
' live in the module-level lists XRefDBs and XRefTas, because MldBlock objects keep reading
' through those transactions until the whole run ends.
Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry

Module mLinienUebersichten
    ''' <summary>
    ''' Filled by LoadFromFile and disposed only in the Finally of GenerateLinienübersichten, so
    ''' xref MldBlock objects can still open layers and attributes through their own transaction
    ''' during the layout loop.
    ''' </summary>
    Public XRefTas As New List(Of Transaction)
    Public XRefDBs As New List(Of Database)

    ''' <summary>
    ''' Works in one transaction under a document lock, so either every erasure and insertion is
    ''' committed together or none is. With CurrentLayoutOnly set, only the layout named by
    ''' LayoutManager.Current is processed, both when deleting and when inserting.
    ''' </summary>
    Public Sub GenerateLinienübersichten(ByVal doc As Document, ByVal CurrentLayoutOnly As Boolean)
        'sub um Linienübersichten zu erstellen
        Dim ta As Transaction = Nothing
        Dim doclock As DocumentLock = Nothing

        Try

            doclock = doc.LockDocument

            ta = doc.Database.TransactionManager.StartTransaction

            '01 - Do deletion of Existing Blocks on Layouts
            Dim layDic As DBDictionary = ta.GetObject(doc.Database.LayoutDictionaryId, OpenMode.ForRead, False, False)
            ' Pass one erases earlier output. It runs over all selected layouts before the MLD
            ' blocks are gathered and before anything is inserted.
            For Each de As DictionaryEntry In layDic
                Dim lay As Layout = ta.GetObject(de.Value, OpenMode.ForRead, False, False)
                ' Layout names are compared in upper case, so the model layout is skipped whatever
                ' its casing.
                If lay.LayoutName.ToUpper <> "MODEL" Then
                    If CurrentLayoutOnly Then
                        If lay.LayoutName.ToUpper <> Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.CurrentLayout.ToUpper Then Continue For
                    End If

                    Dim tCfgs As List(Of LineUebCfg) = ReadConfs4Layout(doc, lay, ta)

                    If tCfgs IsNot Nothing AndAlso tCfgs.Count > 0 Then
                        For Each tcfg As LineUebCfg In tCfgs
                            ' The configured Blockname may hold a path and extension, so only the
                            ' bare file name is used to select the old overview blocks on the
                            ' search layer.
                            Dim ss As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, IO.Path.GetFileNameWithoutExtension(tcfg.Blockname), tcfg.SearchLayer, False, False, "")
                            If ss IsNot Nothing AndAlso ss.Count > 0 Then
                                For Each obId As ObjectId In ss.GetObjectIds
                                    Dim tBlk As BlockReference = ta.GetObject(obId, OpenMode.ForWrite, False, True)
                                    tBlk.Erase()
                                Next
                            End If
                        Next
                    End If
                End If
            Next

            ' The COM document is needed for the layout switching, zooming and VIEWCTR reading
            ' that the managed API does not offer here.
            Dim acDoc As Autodesk.AutoCAD.Interop.AcadDocument = TORTERIO.TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(doc, False)

            '02 Read Reference to MLD
            Dim mldBlks As List(Of MldBlock) = GetMLDBlks(doc, ta)


            '03 Start Passing Layout
            For Each de As DictionaryEntry In layDic
                Dim lay As Layout = ta.GetObject(de.Value, OpenMode.ForRead, False, False)
                If lay.LayoutName.ToUpper <> "MODEL" Then
                    'only current layout
                    If CurrentLayoutOnly Then
                        If lay.LayoutName.ToUpper <> Autodesk.AutoCAD.DatabaseServices.LayoutManager.Current.CurrentLayout.ToUpper Then Continue For
                    End If


                    Dim tCfgs As List(Of LineUebCfg) = ReadConfs4Layout(doc, lay, ta)


                    If tCfgs IsNot Nothing AndAlso tCfgs.Count > 0 Then
                        For Each tcfg As LineUebCfg In tCfgs

                            Dim ss As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectTypeLayout(doc.Editor, "VIEWPORT", "*", lay.LayoutName, False, "")
                            'ViewPorte auf playout finden

                            Dim tOrdLines As New Specialized.OrderedDictionary

                            Dim tOrdClr As New Specialized.OrderedDictionary

                            Dim tColoCol As New Microsoft.VisualBasic.Collection

                            ' The layout is made active before its viewports are handled, because
                            ' the zoom, MSpace switch and active viewport below all act on the
                            ' active layout.
                            acDoc.ActiveLayout = lay.AcadObject
                            For ic = 0 To ss.Count - 1

                                Dim VPId As ObjectId = ss(ic).ObjectId
                                Dim Vp As Viewport = TryCast(ta.GetObject(VPId, OpenMode.ForWrite, False, True), Viewport)
                                ' Only viewports on the configured AFLayer are used, compared
                                ' case-insensitively. Entities that are not Viewport objects
                                ' become Nothing through TryCast and are skipped.
                                If Vp IsNot Nothing AndAlso Vp.Layer.ToLower = tcfg.AFLayer.ToLower Then
                                    Dim pVP As Autodesk.AutoCAD.Interop.Common.IAcadPViewport = Vp.AcadObject
                                    ' Set to False so the viewport uses the world UCS rather than
                                    ' a UCS of its own.
                                    Vp.UcsPerViewport = False

                                    ' The zoom in paper space, the switch into model space, making
                                    ' this viewport the active one and the regen come before VIEWCTR
                                    ' is read, so it is taken from this viewport.
                                    acDoc.MSpace = False
                                    acDoc.Application.ZoomExtents()
                                    doc.Editor.SwitchToModelSpace()

                                    acDoc.MSpace = True
                                    acDoc.ActivePViewport = pVP
                                    acDoc.Regen(Autodesk.AutoCAD.Interop.Common.AcRegenType.acAllViewports)
                                    Dim vctr As Object = acDoc.GetVariable("VIEWCTR")
                                    Dim icent As New Point3d(vctr(0), vctr(1), vctr(2))
                                    ' VIEWCTR is given in UCS coordinates, so it is transformed
                                    ' with the current UCS matrix to compare it with block
                                    ' positions.
                                    icent = icent.TransformBy(doc.Editor.CurrentUserCoordinateSystem)

                                    ' Model-space width is the paper width scaled by the same
                                    ' model/paper ratio as the height. Example: Width 200, Height
                                    ' 100, ViewHeight 50 gives 200 × 0.5 = 100, so the corners lie
                                    ' 50 left and right and 25 above and below the center.
                                    Dim tBreite As Double = Vp.Width * (Vp.ViewHeight / Vp.Height)

                                    Dim bl As New Point3d(icent.X - tBreite / 2, icent.Y - Vp.ViewHeight / 2, 0)
                                    Dim tr As New Point3d(icent.X + tBreite / 2, icent.Y + Vp.ViewHeight / 2, 0)
                                    Dim tl As New Point3d(icent.X - tBreite / 2, icent.Y + Vp.ViewHeight / 2, 0)
                                    Dim br As New Point3d(icent.X + tBreite / 2, icent.Y - Vp.ViewHeight / 2, 0)

                                    ' Each corner goes through RotateVector about the center with
                                    ' the negated TwistAngle, so the outline follows a twisted
                                    ' view.
                                    bl = RotateVector(icent, bl, -Vp.TwistAngle)
                                    tl = RotateVector(icent, tl, -Vp.TwistAngle)
                                    tr = RotateVector(icent, tr, -Vp.TwistAngle)
                                    br = RotateVector(icent, br, -Vp.TwistAngle)

                                    ' The outline is closed by repeating bl as the fifth point,
                                    ' and IsInVP receives it in this order.
                                    Dim tVecs As New List(Of Autodesk.AutoCAD.Geometry.Point3d)
                                    tVecs.Add(bl)
                                    tVecs.Add(tl)
                                    tVecs.Add(tr)
                                    tVecs.Add(br)
                                    tVecs.Add(bl)

                                    If mldBlks IsNot Nothing AndAlso mldBlks.Count > 0 Then
                                        For Each tmldBlk As MldBlock In mldBlks
                                            ' A block must pass the name filter, the attribute
                                            ' filter and a case-insensitive Like match of its
                                            ' layer against SearchLayer before its position is
                                            ' tested.
                                            If tcfg.checkBlockname(tmldBlk.Blockname) = False Then Continue For
                                            If tcfg.checkAttfilter(tmldBlk.Block.AttributeCollection, tmldBlk.OpenTransaction) = False Then Continue For
                                            If tmldBlk.Layername.ToLower Like tcfg.SearchLayer.ToLower Then
                                                If IsInVP(tmldBlk.Position, tVecs) Then
                                                    Dim tNewLine As String = GetLineNumber(tmldBlk.OpenTransaction, tmldBlk.Block.AttributeCollection, tcfg)
                                                    ' OrderedDictionary returns Nothing for a missing
                                                    ' key, so only the first block bringing a given
                                                    ' number records it. Its layer name and colour win
                                                    ' over later duplicates, including those from other
                                                    ' viewports with the same config.
                                                    If tOrdLines.Item(tNewLine) Is Nothing Then
                                                        ' Val drops empty results and text without a leading
                                                        ' positive number, e.g. "" or "X12" give 0 and are
                                                        ' not listed.
                                                        If Val(tNewLine) > 0 Then
                                                            tOrdLines.Add(tNewLine, tNewLine)
                                                            ' tOrdClr and tColoCol use the same "KEY" plus
                                                            ' number key, which the insertion loop later uses to
                                                            ' find the layer name and colour for each number.
                                                            tOrdClr.Add("KEY" & tNewLine, tmldBlk.Layername)
                                                            tColoCol.Add(tmldBlk.Layercolor, "KEY" & tNewLine)
                                                        End If

                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If

                                End If
                            Next

                            Dim pElr As IEnumerator = tOrdLines.GetEnumerator
                            ' The first MoveNext places the enumerator on the first entry, and
                            ' each loop step reads the entry before advancing.
                            pElr.MoveNext()

                            Dim tArr As New ArrayList

                            For i = 0 To tOrdLines.Count - 1
                                tArr.Add(pElr.Current.value.ToString)
                                pElr.MoveNext()
                            Next

                            ' The line numbers are sorted by their leading number, so "2", "9",
                            ' "10" keep that order.
                            tArr = New ArrayList(tArr.ToArray.OrderBy(Function(l) Val(l)).ThenBy(Function(l) l.ToString).ToArray)

                            ' The layout's own block table record receives the inserted overview
                            ' blocks.
                            Dim tBrk As BlockTableRecord = ta.GetObject(lay.BlockTableRecordId, OpenMode.ForWrite, False, True)

                            For i = 0 To tArr.Count - 1
                                ' Index i fills MaxYCnt positions along X before starting a new
                                ' row shifted by DistY. Example: MaxYCnt 3, DistX 10, DistY -5, i
                                ' = 4 gives rowCnt 1, ColCnt 1, so the shift is (10, -5) from
                                ' InsPnt. A MaxYCnt of 0 makes Mod throw, and the Catch below
                                ' reports it.
                                Dim rowCnt As Integer = i Mod tcfg.MaxYCnt
                                Dim ColCnt As Integer = i \ tcfg.MaxYCnt

                                Dim shX As Double = rowCnt * tcfg.DistX
                                Dim shY As Double = ColCnt * tcfg.DistY

                                Dim tpnt As New Point3d(tcfg.InsPnt.X + shX, tcfg.InsPnt.Y + shY, 0)
                                Dim tNewLine As String = tArr(i)
                                ' Each entry goes on a layer named like the layer of the source
                                ' block that first supplied the number. The layer's colour is then
                                ' set from that source layer, so xref layer colours carry over.
                                Dim Layid As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(ta, doc.Database, tOrdClr("KEY" & tNewLine), 7, -1, 0, _
                                                                                               "", True, True, 0)
                                Dim tLay As LayerTableRecord = ta.GetObject(Layid, OpenMode.ForWrite)
                                tLay.Color = tColoCol("KEY" & tNewLine)

                                Dim tBlkId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(ta, tBrk, tcfg.Blockname, tpnt, Layid, _
                                                                                                   New Scale3d(tcfg.Blockscale), 0, True, _
                                                                                                   TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

                                Dim tBlk As BlockReference = ta.GetObject(tBlkId, OpenMode.ForWrite, False, True)

                                ' Only the attribute whose tag equals DestAtt, ignoring case,
                                ' receives the line number. The other attributes keep their
                                ' defaults.
                                For Each attId As ObjectId In tBlk.AttributeCollection
                                    Dim tatr As AttributeReference = ta.GetObject(attId, OpenMode.ForWrite, False, True)

                                    If tatr.Tag.ToLower = tcfg.DestAtt.ToLower Then
                                        tatr.TextString = tNewLine
                                    End If
                                Next

                            Next

                        Next
                    End If
                End If
            Next

            ta.Commit()
            ta.Dispose()
        Catch ex As Exception
            ' Disposing without Commit rolls back every erasure and insertion of this run, and the
            ' message then shows the exception text.
            If ta IsNot Nothing Then ta.Dispose()
            MsgBox("Fehler beim erstellen der Übersichten" & ex.Message)
        Finally
            ' The xref transactions and databases are released only here, after all layouts,
            ' because MldBlock objects read through them until the end.
            For Each tt As Transaction In XRefTas
                If tt IsNot Nothing Then tt.Dispose()
            Next

            For Each txref As Database In XRefDBs
                If txref IsNot Nothing Then txref.Dispose()
            Next
        End Try
        If doclock IsNot Nothing Then doclock.Dispose()
    End Sub

    ''' <summary>
    ''' Holds one block reference found either in the host drawing or in an xref database, together
    ''' with the transaction it was opened in. Later reads of layer colour and attributes must go
    ''' through that same transaction.
    ''' </summary>
    Private Class MldBlock
        ReadOnly _Layercolor As Autodesk.AutoCAD.Colors.Color

        Property Block As BlockReference
        Property Position As Point3d
        Property OpenTransaction As Transaction
        Property Blockname As String
        Property Layername As String
        Property MLDNum As String

        ''' <summary>
        ''' Used for xref content: XRefMat is the BlockTransform of the host's xref insert, so
        ''' Position ends up in host model-space coordinates, while Layername stays the name from
        ''' the xref database.
        ''' </summary>
        Friend Sub New(ByVal ttract As Transaction, ByVal blk As BlockReference, ByVal XRefMat As Matrix3d)
            Me.Blockname = blk.Name
            Me.Layername = blk.Layer
            Me.OpenTransaction = ttract
            Me.Block = blk
            Position = blk.Position.TransformBy(XRefMat)
        End Sub

        Friend Sub New(ByVal ttract As Transaction, ByVal blk As BlockReference)
            Me.Blockname = blk.Name
            Me.Layername = blk.Layer
            Me.OpenTransaction = ttract
            Me.Block = blk
            Position = blk.Position
        End Sub


        ''' <summary>
        ''' Opens the block's layer through OpenTransaction each time it is read, so for xref blocks
        ''' the side database transaction must still be open.
        ''' </summary>
        Friend ReadOnly Property Layercolor As Autodesk.AutoCAD.Colors.Color
            Get

                With CType(Me.OpenTransaction.GetObject(Block.LayerId, OpenMode.ForRead), LayerTableRecord)
                    Return .Color
                End With
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Settings for one overview, read from the attributes of a configuration block. Its insertion
    ''' point becomes the grid origin InsPnt.
    ''' </summary>
    Private Class LineUebCfg
        Public Blockname As String
        Public Blockscale As Double
        Public AFLayer As String
        Public DestAtt As String
        Public SourceAtt As String
        Public SearchLayer As String
        Public MaxYCnt As Integer
        Public DistX As Double
        Public DistY As Double
        Public InsPnt As Point3d
        Public Trennzeichen As String
        Public Blocknamefilter As String
        Private BlockNamefilterSp As String()
        Public blocknamefilterNeg As String
        Private BlocknameFilterNegSP As String()

        Private Attfilter As String
        Private attFilterAtt As String
        Private AttfilterVal As String

        ''' <summary>
        ''' The positive filter must match at least one pattern, then any match of the negative
        ''' filter turns the result back to False. Example: filter "A*;B*" with negative "AB*"
        ''' accepts "AC1" but rejects "ABC". An unset filter is Nothing, which VB compares equal to
        ''' String.Empty, so it lets every name through.
        ''' </summary>
        Public Function checkBlockname(ByVal BlkName As String) As Boolean
            Dim Retval As Boolean = False
            If Blocknamefilter <> String.Empty Then
                For Each item In BlockNamefilterSp
                    If BlkName.ToUpper Like item.ToUpper Then
                        Retval = True
                        Exit For
                    End If
                Next
            Else
                Retval = True
            End If

            If blocknamefilterNeg <> String.Empty Then
                For Each item In BlocknameFilterNegSP
                    If BlkName.ToUpper Like item.ToUpper Then
                        Retval = False
                        Exit For
                    End If
                Next

            End If
            Return Retval
        End Function

        ''' <summary>
        ''' With no ATTFILTER set, every block passes. Otherwise the named attribute's value must
        ''' equal the filter value after trimming and ignoring case.
        ''' </summary>
        Public Function checkAttfilter(ByVal atcol As AttributeCollection, ByVal ta As Transaction) As Boolean
            Dim Retval As Boolean = False
            If attFilterAtt <> String.Empty Then
                Dim tVal As String = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttValue(ta, atcol, attFilterAtt)
                If tVal.ToUpper.Trim = AttfilterVal.ToUpper.Trim Then Retval = True
            Else
                Retval = True
            End If

            Return Retval
        End Function

        ''' <summary>
        ''' Attribute tags are matched in upper case, and tags not listed are ignored. Fields whose
        ''' tag is absent keep their defaults, e.g. MaxYCnt 0 or an empty SearchLayer.
        ''' </summary>
        Sub New(ByVal ta As Transaction, ByVal tBlk As BlockReference)
            Me.InsPnt = tBlk.Position
            For Each item As ObjectId In tBlk.AttributeCollection
                Dim tAtt As AttributeReference = ta.GetObject(item, OpenMode.ForRead)
                Select Case tAtt.Tag.ToUpper
                    Case "BLOCKNAME"
                        Me.Blockname = tAtt.TextString
                    Case "BLOCKSKALIERUNG"
                        ' A point becomes a decimal comma before VB's culture-dependent conversion
                        ' to Double, so "1.5" is read as 1.5 under a comma-decimal culture.
                        Me.Blockscale = tAtt.TextString.Replace(".", ",")
                    Case "AFLAYER"
                        Me.AFLayer = tAtt.TextString
                    Case "ZIELATTRIBUT"
                        Me.DestAtt = tAtt.TextString
                    Case "QUELLATTRIBUT"
                        Me.SourceAtt = tAtt.TextString
                    Case "SEARCHLAYER"
                        Me.SearchLayer = tAtt.TextString
                    Case "MAXYCNT"
                        Me.MaxYCnt = tAtt.TextString
                    Case "DISTX"
                        Me.DistX = tAtt.TextString.Replace(".", ",")
                    Case "DISTY"
                        Me.DistY = tAtt.TextString.Replace(".", ",")
                    Case "SPLITSIGN"
                        Me.Trennzeichen = tAtt.TextString
                    Case "BLOCKNAMEFILTER"
                        Me.Blocknamefilter = tAtt.TextString
                        ' Both commas and semicolons separate the Like patterns.
                        Me.BlockNamefilterSp = Me.Blocknamefilter.Replace(",", ";").Split(";")

                    Case "BLOCKNAMEFILTERNEG"
                        Me.blocknamefilterNeg = tAtt.TextString
                        Me.BlocknameFilterNegSP = Me.blocknamefilterNeg.Replace(",", ";").Split(";")
                    Case "ATTFILTER"


                        ' ATTFILTER has the form "Tag;Value". Text without a semicolon leaves the
                        ' filter unset, so checkAttfilter accepts every block.
                        If tAtt.TextString.Contains(";") Then
                            Me.Attfilter = tAtt.TextString
                            Me.attFilterAtt = Me.Attfilter.Split(";")(0)
                            Me.AttfilterVal = Me.Attfilter.Split(";")(1)

                        End If
                End Select
            Next
        End Sub

    End Class

    ''' <summary>
    ''' Every selected block reference becomes an MldBlock, or, if it is an xref insert, is replaced
    ''' by all block references in the model space of the referenced file, transformed by the
    ''' insert's BlockTransform.
    ''' </summary>
    Private Function GetMLDBlks(ByVal acaddoc As Document, ByVal ttrAct As Transaction) As List(Of MldBlock)
        Dim retVal As New List(Of MldBlock)

        Dim ss As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(acaddoc.Editor, "INSERT", "*", True, False, "")
        If ss IsNot Nothing AndAlso ss.Count > 0 Then
            For Each ObjId As ObjectId In ss.GetObjectIds
                Dim tBlk As BlockReference = ttrAct.GetObject(ObjId, OpenMode.ForWrite, False, True)

                Dim bltr As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(ttrAct, tBlk, OpenMode.ForRead, True)
                If bltr.IsFromExternalReference Then
                    Dim tfilename As String = bltr.PathName
                    ' A stored path that does not exist is treated as relative and combined with
                    ' the host drawing's folder, so ".\" and "..\" resolve from there.
                    If Not File.Exists(tfilename) Then
                        ' Path.Combine returns the second part unchanged when it is rooted, so
                        ' only relative paths take the host folder.
                        tfilename = IO.Path.Combine(Path.GetDirectoryName(acaddoc.Name) & "\", tfilename)
                    End If
                    Dim tXrefBlks As List(Of MldBlock) = LoadFromFile(tfilename, tBlk.BlockTransform)
                    ' LoadFromFile returns a possibly partial list even after an error, so blocks
                    ' read before a failure are still used.
                    If tXrefBlks IsNot Nothing Then retVal.AddRange(tXrefBlks)

                Else
                    retVal.Add(New MldBlock(ttrAct, tBlk))
                End If
            Next


        End If

        Return retVal
    End Function

    ''' <summary>
    ''' The database and transaction are added to the module lists before the file is read, so they
    ''' are disposed in the caller's Finally even when ReadDwgFile throws. The Database constructor
    ''' is asked for no default drawing and no document association, as suits a side database.
    ''' </summary>
    Private Function LoadFromFile(ByVal filename As String, ByVal XRefmat As Matrix3d) As List(Of MldBlock)
        Dim retval As New List(Of MldBlock)
        Dim tDbs As Database = Nothing
        Dim ta As Transaction = Nothing
        Try
            tDbs = New Database(False, True)
            XRefDBs.Add(tDbs)
            tDbs.ReadDwgFile(filename, IO.FileShare.ReadWrite, False, "")
            ta = tDbs.TransactionManager.StartTransaction
            XRefTas.Add(ta)


            Dim MSpace As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(ta, tDbs, OpenMode.ForRead)
            For Each spaceId As ObjectId In MSpace
                ' Erased or invalid entries in model space are skipped, since opening them would
                ' fail.
                If spaceId.IsValid AndAlso Not spaceId.IsErased AndAlso Not spaceId.IsEffectivelyErased Then
                    Dim tEnt As Entity = CType(ta.GetObject(spaceId, OpenMode.ForRead), Entity)
                    If TypeOf (tEnt) Is BlockReference Then
                        Dim tBlk As BlockReference = tEnt
                        ' Only block references are kept, and nested xrefs inside the loaded file
                        ' are not followed.
                        retval.Add(New MldBlock(ta, tBlk, XRefmat))
                    End If
                End If
            Next
        Catch ex As Exception
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
        Finally

        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Erases all blocks selected by the config's Blockname on its SearchLayer within the caller's
    ''' transaction. Any exception, including one from a Nothing selection, is swallowed, so
    ''' erasures made before the failure remain.
    ''' </summary>
    Private Function DelOldUebBlks(ByVal tcfg As LineUebCfg, ByVal ta As Transaction, ByVal doc As Document)
        Try

            Dim ss As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(doc.Editor, tcfg.Blockname, tcfg.SearchLayer, False, False, "")
            If ss.Count > 0 Then
                Dim tBlks As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, ta, OpenMode.ForWrite)
                For Each tBlk As BlockReference In tBlks
                    tBlk.Erase()
                Next
            End If

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' The point is tested against the closed outline built from the viewport corners.
    ''' </summary>
    Private Function IsInVP(ByVal tChkPnt As Point3d, ByVal tpnts As List(Of Point3d)) As Boolean
        Return PointInArea(tChkPnt, tpnts)
    End Function

    ''' <summary>
    ''' Returns the text of the SourceAtt attribute before the first separator, e.g. "12-A" with
    ''' separator "-" gives "12". It gives "" when no tag matches or on any error, which the
    ''' caller's Val check then drops.
    ''' </summary>
    Private Function GetLineNumber(ByVal ta As Transaction, ByVal attColl As AttributeCollection, ByVal tConf As LineUebCfg)
        Try
            Dim tretVal As String = ""

            If attColl IsNot Nothing AndAlso attColl.Count > 0 Then
                For Each objid As ObjectId In attColl
                    Dim tatr As AttributeReference = ta.GetObject(objid, OpenMode.ForRead)
                    If tatr.Tag.ToUpper = tConf.SourceAtt.ToUpper Then
                        tretVal = tatr.TextString.Split(tConf.Trennzeichen)(0)
                        Exit For
                    End If
                Next
            End If


            Return tretVal
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Reads the configuration blocks on the layer named in the application settings on the given
    ''' layout. Entities that are not block references are ignored. It returns Nothing when nothing
    ''' is selected or on error, so callers check for both Nothing and an empty list.
    ''' </summary>
    Private Function ReadConfs4Layout(ByVal doc As Document, ByVal tLayout As Layout, ByVal ta As Transaction) As List(Of LineUebCfg)
        Try
            Dim ss As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectTypeLayout(doc.Editor, Nothing, My.Settings.LineUebCFGLayer, tLayout.LayoutName, False, "")
            If ss IsNot Nothing AndAlso ss.Count > 0 Then

                Dim tlist As New List(Of LineUebCfg)
                For Each obId As ObjectId In ss.GetObjectIds
                    Dim tEnt As Entity = CType(ta.GetObject(obId, OpenMode.ForRead), Entity)
                    If TypeOf (tEnt) Is BlockReference Then
                        Dim tBlk As BlockReference = tEnt
                        tlist.Add(New LineUebCfg(ta, tBlk))
                    End If
                Next

                Return tlist
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Module
