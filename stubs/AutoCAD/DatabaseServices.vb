' Stand-in for AutoCAD's managed API (not the real product): the drawing database with its layer
' table, model and paper space, and the entity types that the checks query.
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    ''' <summary>
    ''' Only the ByLayer/ByBlock/Default values are named; a DXF weight such as 25 is kept as is.
    ''' </summary>
    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
    End Enum

    Public Structure Handle
        Public ReadOnly Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub
    End Structure

    Public Structure ObjectId
        Friend ReadOnly pObject As DBObject

        Friend Sub New(obj As DBObject)
            pObject = obj
        End Sub
    End Structure

    Public Structure Extents3d
        Public ReadOnly MinPoint As Point3d
        Public ReadOnly MaxPoint As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min
            MaxPoint = max
        End Sub
    End Structure

    Public Class DBObject
        Public Property Handle As Handle

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
    End Class

    Public Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        ''' <summary>256 is ByLayer, 0 ByBlock.</summary>
        Public Property ColorIndex As Integer = 256
        Public Property Linetype As String = "BYLAYER"
        Public Property LineWeight As LineWeight = LineWeight.ByLayer
        Public Property GeometricExtents As Extents3d
    End Class

    Public Class BlockReference
        Inherits Entity
    End Class

    Public Class Polyline
        Inherits Entity
        Public Property Closed As Boolean
    End Class

    Public Class Hatch
        Inherits Entity
    End Class

    Public Class Solid
        Inherits Entity
    End Class

    Public Class Spline
        Inherits Entity
    End Class

    Public Class Dimension
        Inherits Entity
        ''' <summary>The text override; empty when the measured value is shown.</summary>
        Public Property DimensionText As String = ""
    End Class

    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
    End Class

    Public Class MText
        Inherits Entity
        ''' <summary>The text without format codes.</summary>
        Public Property Text As String = ""
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Shared ReadOnly ModelSpace As String = "*Model_Space"
        Public Shared ReadOnly PaperSpace As String = "*Paper_Space"
        Friend ReadOnly pEntities As New List(Of Entity)

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pEntities.Select(Function(e) e.ObjectId).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' Records by name, ignoring case; enumerating gives their ids.
    ''' </summary>
    Public Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend ReadOnly pRecords As New List(Of SymbolTableRecord)

        Default Public ReadOnly Property Item(key As String) As ObjectId
            Get
                ' A name that is not in the table throws InvalidOperationException from First in
                ' this stub, where AutoCAD throws its own exception.
                Return pRecords.First(Function(r) String.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase)).ObjectId
            End Get
        End Property

        Public Function Has(key As String) As Boolean
            Return pRecords.Any(Function(r) String.Equals(r.Name, key, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pRecords.Select(Function(r) r.ObjectId).GetEnumerator()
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

    Public Class ViewTableRecord
        Inherits SymbolTableRecord
        Public Property CenterPoint As Point2d
        Public Property Height As Double
        Public Property Width As Double
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    ''' <summary>
    ''' Hands out the objects of the read drawing; nothing is written back, so Dispose has nothing to undo.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable

        ''' <summary>
        ''' The mode is ignored here, and the same object comes back for reading or writing. In
        ''' AutoCAD the mode decides whether the object may be changed.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.pObject
        End Function

        ''' <summary>
        ''' Empty in this stub, so nothing is undone. In AutoCAD, disposing a transaction that was
        ''' not committed rolls back its changes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' A drawing read from an ASCII DXF file: the LAYER table and the ENTITIES section.
    ''' </summary>
    Public Class Database
        Private pFilename As String
        Private pBlockTable As New BlockTable
        Private pLayerTable As New LayerTable
        Private pTransactionManager As New TransactionManager

        Friend Sub New(fileName As String)
            pFilename = fileName
            Dim modelSpace As New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace}
            Dim paperSpace As New BlockTableRecord With {.Name = BlockTableRecord.PaperSpace}
            pBlockTable.pRecords.Add(modelSpace)
            pBlockTable.pRecords.Add(paperSpace)
            AddLayer("0")

            Dim lines As String() = IO.File.ReadAllLines(fileName)
            Dim section As String = ""
            Dim i As Integer = 0
            While i + 1 < lines.Length
                ' One record: its type (group code 0) and the pairs up to the next code 0.
                Dim recordType As String = lines(i + 1).Trim
                Dim pairs As New List(Of KeyValuePair(Of Integer, String))
                i += 2
                While i + 1 < lines.Length AndAlso CInt(lines(i).Trim) <> 0
                    pairs.Add(New KeyValuePair(Of Integer, String)(CInt(lines(i).Trim), lines(i + 1)))
                    i += 2
                End While

                Select Case recordType
                    Case "SECTION"
                        section = pairs.Where(Function(p) p.Key = 2).Select(Function(p) p.Value.Trim).FirstOrDefault
                    Case "ENDSEC"
                        section = ""
                    Case "LAYER"
                        If section = "TABLES" Then
                            AddLayer(pairs.Where(Function(p) p.Key = 2).Select(Function(p) p.Value.Trim).FirstOrDefault)
                        End If
                    Case "VERTEX", "SEQEND", "ATTRIB"
                    Case Else
                        If section = "ENTITIES" Then
                            Dim ent As Entity = ReadEntity(recordType, pairs)
                            AddLayer(ent.Layer)
                            If pairs.Any(Function(p) p.Key = 67 AndAlso p.Value.Trim = "1") Then
                                paperSpace.pEntities.Add(ent)
                            Else
                                modelSpace.pEntities.Add(ent)
                            End If
                        End If
                End Select
            End While
        End Sub

        Private Sub AddLayer(name As String)
            If Not String.IsNullOrEmpty(name) AndAlso Not pLayerTable.Has(name) Then
                pLayerTable.pRecords.Add(New LayerTableRecord With {.Name = name})
            End If
        End Sub

        Private Shared Function ReadEntity(recordType As String, pairs As List(Of KeyValuePair(Of Integer, String))) As Entity
            Dim ent As Entity
            Select Case recordType
                Case "TEXT"
                    ent = New DBText
                Case "MTEXT"
                    ent = New MText
                Case "LWPOLYLINE"
                    ent = New Polyline
                Case "INSERT"
                    ent = New BlockReference
                Case "DIMENSION"
                    ent = New Dimension
                Case "HATCH"
                    ent = New Hatch
                Case "SOLID"
                    ent = New Solid
                Case "SPLINE"
                    ent = New Spline
                Case Else
                    ' Any other DXF type, such as LINE or CIRCLE, becomes a plain Entity in this
                    ' stub, whereas AutoCAD gives Line or Circle. Type filters therefore match it
                    ' only as Entity.
                    ent = New Entity
            End Select

            Dim xs As New List(Of Double)
            Dim ys As New List(Of Double)
            Dim mtext As String = ""
            For Each p As KeyValuePair(Of Integer, String) In pairs
                Dim v As String = p.Value.Trim
                Select Case p.Key
                    Case 1
                        If TypeOf ent Is DBText Then CType(ent, DBText).TextString = p.Value
                        If TypeOf ent Is Dimension Then CType(ent, Dimension).DimensionText = p.Value
                        mtext &= p.Value
                    Case 3
                        mtext &= p.Value
                    Case 5
                        ent.Handle = New Handle(Convert.ToInt64(v, 16))
                    Case 6
                        ent.Linetype = v
                    Case 8
                        ent.Layer = v
                    Case 10 To 18
                        xs.Add(Double.Parse(v, Globalization.CultureInfo.InvariantCulture))
                    Case 20 To 28
                        ys.Add(Double.Parse(v, Globalization.CultureInfo.InvariantCulture))
                    Case 62
                        ent.ColorIndex = CInt(v)
                    Case 70
                        If TypeOf ent Is Polyline Then CType(ent, Polyline).Closed = (CInt(v) And 1) = 1
                    Case 370
                        ent.LineWeight = CType(CInt(v), LineWeight)
                End Select
            Next
            If TypeOf ent Is MText Then CType(ent, MText).Text = StripMTextCodes(mtext)
            If xs.Count > 0 AndAlso ys.Count > 0 Then
                ' Extents here are only the box around the coordinates in group codes 10 to 18 and
                ' 20 to 28, not the geometry AutoCAD computes. A radius or text height does not
                ' widen the box, and an entity without coordinates keeps extents at the origin.
                ent.GeometricExtents = New Extents3d(New Point3d(xs.Min, ys.Min, 0), New Point3d(xs.Max, ys.Max, 0))
            End If
            Return ent
        End Function

        ''' <summary>
        ''' MText contents without format codes: \P is a line break, \~ a space, codes such as
        ''' \fArial|b0; or \H2.5; and toggles such as \L are dropped, braces too, \\ \{ \} stay as the character.
        ''' </summary>
        Private Shared Function StripMTextCodes(contents As String) As String
            Return Text.RegularExpressions.Regex.Replace(contents, "\\([\\{}])|\\P|\\~|\\[ACcFfHQTWp][^;]*;|\\[LlOoKk]|[{}]",
                Function(m) If(m.Groups(1).Success, m.Groups(1).Value, If(m.Value = "\P", vbLf, If(m.Value = "\~", " ", ""))))
        End Function

        Public ReadOnly Property Filename As String
            Get
                Return pFilename
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return pBlockTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return pLayerTable.ObjectId
            End Get
        End Property

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return pTransactionManager
            End Get
        End Property
    End Class
End Namespace
