' Stand-in for AutoCAD's managed API (not the real product): the document manager, the active
' document and its lock. A drawing is opened from an ASCII DXF file; the renderer is not rebuilt,
' so a captured view is a blank bitmap of the asked size.
Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>
        ''' Reads the DXF file and makes it the active document.
        ''' </summary>
        Public Function Open(fileName As String, forReadOnly As Boolean) As Document
            MdiActiveDocument = New Document(New DatabaseServices.Database(fileName))
            Return MdiActiveDocument
        End Function
    End Class

    Public Class Document
        Private pDatabase As DatabaseServices.Database
        Private pEditor As New EditorInput.Editor

        Friend Sub New(db As DatabaseServices.Database)
            pDatabase = db
        End Sub

        Public ReadOnly Property Database As DatabaseServices.Database
            Get
                Return pDatabase
            End Get
        End Property

        Public ReadOnly Property Editor As EditorInput.Editor
            Get
                Return pEditor
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return pDatabase.Filename
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function

        Public Function CapturePreviewImage(width As UInteger, height As UInteger) As Drawing.Bitmap
            Return New Drawing.Bitmap(CInt(width), CInt(height))
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    ''' <summary>
    ''' Keeps the current view; GetCurrentView hands out a copy, as AutoCAD does.
    ''' </summary>
    Public Class Editor
        Private pView As New DatabaseServices.ViewTableRecord

        Public Function GetCurrentView() As DatabaseServices.ViewTableRecord
            Return New DatabaseServices.ViewTableRecord With {.CenterPoint = pView.CenterPoint, .Height = pView.Height, .Width = pView.Width}
        End Function

        Public Sub SetCurrentView(value As DatabaseServices.ViewTableRecord)
            pView = value
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure
End Namespace
