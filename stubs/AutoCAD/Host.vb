' Stand-in for AutoCAD's host side: a CAD system is not rebuilt here. The documents, the command
' attribute, and the parts that only serve a screen (there is none: they draw nothing). See README.md.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

    Public Class Document
        Public ReadOnly Property Name As String
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor

        Friend Sub New(name As String, database As Database)
            Me.Name = name
            Me.Database = database
            Editor = New Editor(Me)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    ''' <summary>One program works on the drawing: there is nothing to lock.</summary>
    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>Reads the drawing file and makes it the active document, named by that path.</summary>
        Public Function Open(fileName As String) As Document
            Dim db As New Database(False, True)
            db.ReadDwgFile(fileName, IO.FileShare.Read, False, "")
            MdiActiveDocument = New Document(fileName, db)
            Return MdiActiveDocument
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core

    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Runtime

    <Flags>
    Public Enum CommandFlags
        UsePickSet = 2
        Redraw = 4
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute

        Public ReadOnly Property GlobalName As String

        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Internal

    ''' <summary>There is no screen: both do nothing.</summary>
    Public Class Utils
        Public Shared Sub SetFocusToDwgView()
        End Sub

        Public Shared Sub PostCommandPrompt()
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.GraphicsInterface

    Public Class WorldDraw
        Public ReadOnly Property Geometry As New WorldGeometry
    End Class

    Public Class WorldGeometry
        ''' <summary>There is no screen: nothing is drawn.</summary>
        Public Function Draw(value As Object) As Boolean
            Return True
        End Function
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Interop

    ''' <summary>The document's COM object.</summary>
    Public Class AcadDocument
        Private ReadOnly document As ApplicationServices.Document

        Public Sub New(document As ApplicationServices.Document)
            Me.document = document
        End Sub

        Private activeViewport As Viewport

        Public Property MSpace As Boolean
        Public ReadOnly Property Application As New AcadApplication

        ''' <summary>Makes that layout (a Layout's AcadObject) current.</summary>
        Public WriteOnly Property ActiveLayout As Object
            Set(value As Object)
                document.Database.CurrentLayout = CType(value, Layout).LayoutName
            End Set
        End Property

        ''' <summary>Makes that viewport (a Viewport's AcadObject) the active one of its layout.</summary>
        Public WriteOnly Property ActivePViewport As Common.IAcadPViewport
            Set(value As Common.IAcadPViewport)
                activeViewport = CType(value, Viewport)
            End Set
        End Property

        ''' <summary>There is no screen: nothing to regenerate.</summary>
        Public Sub Regen(which As Common.AcRegenType)
        End Sub

        ''' <summary>VIEWCTR: the ViewCenter (x, y, 0) of the current layout's active viewport, else of its first.</summary>
        Public Function GetVariable(name As String) As Object
            If Not String.Equals(name, "VIEWCTR", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim db = document.Database
            Dim space = CType(db.LayoutByName(db.CurrentLayout).BlockTableRecordId.Obj, BlockTableRecord)
            Dim vp = If(activeViewport IsNot Nothing AndAlso activeViewport.BlockId = space.ObjectId, activeViewport,
                space.Select(Function(id) id.Obj).OfType(Of Viewport)().First())
            Return New Double() {vp.ViewCenter.X, vp.ViewCenter.Y, 0}
        End Function
    End Class

    Public Class AcadApplication
        ''' <summary>There is no screen: nothing to zoom.</summary>
        Public Sub ZoomExtents()
        End Sub
    End Class

End Namespace

Namespace Autodesk.AutoCAD.Interop.Common

    Public Enum AcRegenType
        acAllViewports
    End Enum

    Public Interface IAcadPViewport
    End Interface

End Namespace
