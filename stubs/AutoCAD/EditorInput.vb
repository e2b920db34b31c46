' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput: a CAD system is not rebuilt here. The command
' line is standard input and output: each prompt writes its message and reads one typed line.
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface

Namespace Autodesk.AutoCAD.EditorInput

    Public Enum PromptStatus
        OK
        Keyword
        None
        Cancel
        [Error]
    End Enum

    Public Enum SamplerStatus
        OK
        NoChange
    End Enum

    Public Class PromptOptions
        Public Property Message As String
        Public ReadOnly Property Keywords As New List(Of String)
        Public Property AllowNone As Boolean
        Public Property AppendKeywordsToMessage As Boolean

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptStringOptions
        Inherits PromptOptions

        ''' <summary>
        ''' Never read here: a whole typed line is taken with its spaces, while in AutoCAD a space
        ''' ends the input unless this is True.
        ''' </summary>
        Public Property AllowSpaces As Boolean

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptNestedEntityOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property StringResult As String

        Friend Sub New(status As PromptStatus, stringResult As String)
            Me.Status = status
            Me.StringResult = stringResult
        End Sub
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult

        Public ReadOnly Property ObjectId As ObjectId

        Friend Sub New(status As PromptStatus, stringResult As String, objectId As ObjectId)
            MyBase.New(status, stringResult)
            Me.ObjectId = objectId
        End Sub
    End Class

    Public Class PromptNestedEntityResult
        Inherits PromptEntityResult

        Private ReadOnly containers As ObjectId()

        Friend Sub New(status As PromptStatus, stringResult As String, objectId As ObjectId, containers As ObjectId())
            MyBase.New(status, stringResult, objectId)
            Me.containers = containers
        End Sub

        Public Function GetContainers() As ObjectId()
            Return containers
        End Function
    End Class

    Public Class PromptPointResult
        Inherits PromptResult

        Public ReadOnly Property Value As Point3d

        Friend Sub New(status As PromptStatus, stringResult As String, value As Point3d)
            MyBase.New(status, stringResult)
            Me.Value = value
        End Sub
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet

        Friend Sub New(status As PromptStatus, value As SelectionSet)
            Me.Status = status
            Me.Value = value
        End Sub
    End Class

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()

        Public Sub New(values As TypedValue())
            Me.Values = values
        End Sub
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId

        Friend Sub New(objectId As ObjectId)
            Me.ObjectId = objectId
        End Sub
    End Class

    Public Class SelectionSet
        Implements IEnumerable(Of SelectedObject)

        Private ReadOnly items As List(Of SelectedObject)

        Friend Sub New(items As List(Of SelectedObject))
            Me.items = items
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return items(index)
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return items.Select(Function(i) i.ObjectId).ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of SelectedObject) Implements IEnumerable(Of SelectedObject).GetEnumerator
            Return items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Hands the typed point to the jig.</summary>
    Public Class JigPrompts
        Private ReadOnly point As Point3d

        Friend Sub New(point As Point3d)
            Me.point = point
        End Sub

        Public Function AcquirePoint() As PromptPointResult
            Return New PromptPointResult(PromptStatus.OK, Nothing, point)
        End Function
    End Class

    Public MustInherit Class DrawJig
        Protected Friend MustOverride Function Sampler(prompts As JigPrompts) As SamplerStatus
        Protected Friend MustOverride Function WorldDraw(draw As WorldDraw) As Boolean
    End Class

    ''' <summary>
    ''' A typed line answers a prompt: a keyword of the prompt (any case) gives Keyword, an empty line
    ''' is Enter (None; at a text prompt an empty text, OK), "*Cancel*" or the end of input is Esc
    ''' (Cancel). Entities are picked by their handle, points typed as "x,y" or "x,y,z".
    ''' </summary>
    Public Class Editor
        Private ReadOnly document As Document

        Friend Sub New(document As Document)
            Me.document = document
        End Sub

        ''' <summary>
        ''' Always the identity and cannot be set here, unlike AutoCAD, where this property can be
        ''' set and follows the drawing's current UCS.
        ''' </summary>
        Public ReadOnly Property CurrentUserCoordinateSystem As Matrix3d = Matrix3d.Identity

        Public Sub WriteMessage(message As String)
            ' Adds a line break after every message and takes no format arguments, unlike
            ' AutoCAD's WriteMessage, which writes the text as given, with format parameters, and
            ' adds no line break.
            Console.WriteLine(message)
        End Sub

        ''' <summary>There is no screen: nothing to update.</summary>
        Public Sub UpdateScreen()
        End Sub

        ''' <summary>There is no screen: the stand-in keeps no active space.</summary>
        Public Sub SwitchToModelSpace()
        End Sub

        Public Function GetString(message As String) As PromptResult
            Return GetString(New PromptStringOptions(message))
        End Function

        Public Function GetString(options As PromptStringOptions) As PromptResult
            Dim text As String = Nothing
            Dim status = Ask(options, text)
            ' A text prompt has no Enter of its own: an empty line is an empty text.
            Return New PromptResult(If(status = PromptStatus.None, PromptStatus.OK, status), text)
        End Function

        Public Function GetPoint(message As String) As PromptPointResult
            Return GetPoint(New PromptPointOptions(message))
        End Function

        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Dim text As String = Nothing
            Dim status = Ask(options, text)
            Dim point As Point3d
            If status = PromptStatus.OK Then
                Try
                    point = Point3d.Parse(text)
                Catch ex As FormatException
                    ' A line that is not a point ends the prompt with Error here, where AutoCAD
                    ' rejects the input and asks again.
                    status = PromptStatus.Error
                End Try
            End If
            Return New PromptPointResult(status, text, point)
        End Function

        Public Function GetEntity(message As String) As PromptEntityResult
            Return Pick(New PromptNestedEntityOptions(message), False)
        End Function

        Public Function GetNestedEntity(message As String) As PromptNestedEntityResult
            Return GetNestedEntity(New PromptNestedEntityOptions(message))
        End Function

        ''' <summary>
        ''' A block reference's handle picks the first entity of its definition that is no attribute
        ''' definition, with the reference as container, as a click on the block's lines does.
        ''' </summary>
        Public Function GetNestedEntity(options As PromptNestedEntityOptions) As PromptNestedEntityResult
            Return Pick(options, True)
        End Function

        Private Function Pick(options As PromptNestedEntityOptions, nested As Boolean) As PromptNestedEntityResult
            Dim text As String = Nothing
            Dim status = Ask(options, text)
            Dim picked As Entity = Nothing
            Dim containers As New List(Of ObjectId)
            If status = PromptStatus.OK Then
                picked = document.Database.FindEntity(text)
                Dim block = TryCast(picked, BlockReference)
                If nested AndAlso block IsNot Nothing Then
                    picked = CType(block.BlockTableRecord.Obj, BlockTableRecord).Select(Function(id) CType(id.Obj, Entity)).FirstOrDefault(Function(e) Not TypeOf e Is AttributeDefinition)
                    containers.Add(block.ObjectId)
                End If
                If picked Is Nothing Then status = PromptStatus.Error
            End If
            Return New PromptNestedEntityResult(status, text, If(picked Is Nothing, Nothing, picked.ObjectId), containers.ToArray())
        End Function

        ''' <summary>A typed point goes to the jig's Sampler and is drawn; anything else cancels.</summary>
        Public Function Drag(jig As DrawJig) As PromptResult
            Dim result = GetPoint("")
            If result.Status <> PromptStatus.OK Then Return New PromptResult(PromptStatus.Cancel, result.StringResult)
            ' Sampler runs once with the single typed point, and its returned status is ignored;
            ' AutoCAD calls it again for every cursor move until the user picks.
            jig.Sampler(New JigPrompts(result.Value))
            jig.WorldDraw(New WorldDraw)
            Return result
        End Function

        ''' <summary>
        ''' The entities of every space that are not erased and fit each filter value: a comma-separated
        ''' list of patterns with * and ?, without regard to case.
        ''' </summary>
        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Dim found As New List(Of SelectedObject)
            For Each entry As DictionaryEntry In document.Database.Layouts
                Dim layout = CType(CType(entry.Value, ObjectId).Obj, Layout)
                For Each id In CType(layout.Block.Obj, BlockTableRecord)
                    If filter.Values.All(Function(v) Fits(v, CType(id.Obj, Entity), layout.LayoutName)) Then found.Add(New SelectedObject(id))
                Next
            Next
            If found.Count = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(found))
        End Function

        Private Shared Function Fits(filter As TypedValue, entity As Entity, layoutName As String) As Boolean
            Dim value As String
            Select Case filter.TypeCode
                Case DxfCode.Start
                    value = If(TypeOf entity Is BlockReference, "INSERT", entity.GetType().Name.ToUpperInvariant())
                Case DxfCode.BlockName
                    value = TryCast(entity, BlockReference)?.Name
                Case DxfCode.LayerName
                    value = entity.Layer
                ' Any DXF code other than these three is matched against the layout name, so a
                ' filter on, for example, colour does not test colour here as it does in AutoCAD.
                Case Else
                    value = layoutName
            End Select
            ' Only * and ? act as wildcards here; other characters that AutoCAD's wild-card
            ' matching treats specially, such as #, @ and ~, are matched literally.
            Return value IsNot Nothing AndAlso CStr(filter.Value).Split(","c).Any(
                Function(p) Regex.IsMatch(value, "^" & Regex.Escape(p).Replace("\*", ".*").Replace("\?", ".") & "$", RegexOptions.IgnoreCase))
        End Function

        Private Shared Function Ask(options As PromptOptions, ByRef text As String) As PromptStatus
            Dim keywords = If(options.AppendKeywordsToMessage AndAlso options.Keywords.Count > 0, " [" & String.Join("/", options.Keywords) & "]", "")
            Console.Write(options.Message & keywords & ": ")
            Dim typed = Console.ReadLine()
            text = typed
            If typed Is Nothing OrElse typed = "*Cancel*" Then Return PromptStatus.Cancel
            If typed = "" Then Return PromptStatus.None
            Dim keyword = options.Keywords.FirstOrDefault(Function(k) String.Equals(k, typed, StringComparison.OrdinalIgnoreCase))
            If keyword Is Nothing Then Return PromptStatus.OK
            text = keyword
            Return PromptStatus.Keyword
        End Function
    End Class

End Namespace
