Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>
''' Queries over a block table record (model or paper space) shared by the checks. Layer names
''' compare ignoring case.
''' </summary>
Public Class CheckBase

    Public Enum ElementType
        Block
        Hatch
        Polyline
        PolylineClosed
        Text
        Solid
        Bemassung
        Spline
    End Enum

    ''' <summary>
    ''' The entities of type T; layers Nothing means every layer, invertLayers keeps the
    ''' entities on none of the layers.
    ''' </summary>
    Public Shared Function GetElements(Of T As Entity)(tr As Transaction, btr As BlockTableRecord, layers As List(Of String), invertLayers As Boolean) As List(Of T)
        Return GetElements(tr, btr, New List(Of Type) From {GetType(T)}, layers, False, invertLayers).Cast(Of T).ToList
    End Function

    ''' <summary>
    ''' The entities of any of the types (excludeTypes False) or of none of them (True), on the
    ''' layers (invertLayers False) or on none of them (True); layers Nothing means every layer.
    ''' </summary>
    Public Shared Function GetElements(tr As Transaction, btr As BlockTableRecord, types As List(Of Type), layers As List(Of String), excludeTypes As Boolean, invertLayers As Boolean) As List(Of Entity)
        Dim ret As New List(Of Entity)
        For Each id As ObjectId In btr
            Dim ent As Entity = TryCast(tr.GetObject(id, OpenMode.ForRead), Entity)
            If ent Is Nothing Then Continue For
            Dim typeFits As Boolean = types.Any(Function(tp) tp.IsInstanceOfType(ent)) <> excludeTypes
            Dim layerFits As Boolean = layers Is Nothing OrElse layers.Contains(ent.Layer, StringComparer.OrdinalIgnoreCase) <> invertLayers
            If typeFits AndAlso layerFits Then
                ret.Add(ent)
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' The names in the layer table that fit an AutoCAD-style wildcard ("?" one character, "*"
    ''' any run), ignoring case.
    ''' </summary>
    Public Shared Function LayersToList(tr As Transaction, db As Database, pattern As String) As List(Of String)
        Dim ret As New List(Of String)
        Dim regex As New Text.RegularExpressions.Regex("^" & Text.RegularExpressions.Regex.Escape(pattern).Replace("\?", ".").Replace("\*", ".*") & "$", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Dim lt As LayerTable = CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
        For Each id As ObjectId In lt
            Dim ltr As LayerTableRecord = CType(tr.GetObject(id, OpenMode.ForRead), LayerTableRecord)
            If regex.IsMatch(ltr.Name) Then
                ret.Add(ltr.Name)
            End If
        Next
        Return ret
    End Function

    Public Shared Function GetBlkFromLayer(tr As Transaction, btr As BlockTableRecord, layer As String) As List(Of BlockReference)
        Return GetElements(Of BlockReference)(tr, btr, New List(Of String) From {layer}, False)
    End Function

    Public Shared Function GetPolyFromLayer(tr As Transaction, btr As BlockTableRecord, layer As String) As List(Of Polyline)
        Return GetElements(Of Polyline)(tr, btr, New List(Of String) From {layer}, False)
    End Function

    Public Shared Function GetHatchFromLayer(tr As Transaction, btr As BlockTableRecord, layer As String) As List(Of Hatch)
        Return GetElements(Of Hatch)(tr, btr, New List(Of String) From {layer}, False)
    End Function

    Public Shared Function GetElementsFromLayer(tr As Transaction, btr As BlockTableRecord, layer As String) As List(Of Entity)
        Return GetElements(Of Entity)(tr, btr, New List(Of String) From {layer}, False)
    End Function

    ''' <summary>
    ''' The entities whose colour, linetype or lineweight is not ByLayer, one key each; every
    ''' key is present, with an empty list when nothing was found.
    ''' </summary>
    Public Shared Function GetElementsNotByLayer(tr As Transaction, btr As BlockTableRecord) As Dictionary(Of String, List(Of Entity))
        Dim all As List(Of Entity) = GetElements(Of Entity)(tr, btr, Nothing, False)
        Dim ret As New Dictionary(Of String, List(Of Entity))
        ret.Add("Farbe", all.Where(Function(e) e.ColorIndex <> 256).ToList)
        ret.Add("Linientyp", all.Where(Function(e) Not e.Linetype.Equals("BYLAYER", StringComparison.OrdinalIgnoreCase)).ToList)
        ret.Add("Linienstärke", all.Where(Function(e) e.LineWeight <> LineWeight.ByLayer).ToList)
        Return ret
    End Function

    ''' <summary>
    ''' Zooms the view to the entity and captures it. picSize empty gives 800 x 600 pixels;
    ''' restoreView sets the previous view back after the capture.
    ''' </summary>
    Public Shared Function TakeScreenshot(doc As Document, ent As Entity, picSize As Drawing.Size, restoreView As Boolean) As Drawing.Bitmap
        If picSize.IsEmpty Then picSize = New Drawing.Size(800, 600)
        Dim oldView As ViewTableRecord = doc.Editor.GetCurrentView()
        Dim view As ViewTableRecord = doc.Editor.GetCurrentView()
        Dim ext As Extents3d = ent.GeometricExtents
        view.CenterPoint = New Autodesk.AutoCAD.Geometry.Point2d((ext.MinPoint.X + ext.MaxPoint.X) / 2, (ext.MinPoint.Y + ext.MaxPoint.Y) / 2)
        view.Height = Math.Max(ext.MaxPoint.Y - ext.MinPoint.Y, 1) * 1.1
        view.Width = Math.Max(ext.MaxPoint.X - ext.MinPoint.X, 1) * 1.1
        doc.Editor.SetCurrentView(view)
        Dim ret As Drawing.Bitmap = doc.CapturePreviewImage(CUInt(picSize.Width), CUInt(picSize.Height))
        If restoreView Then
            doc.Editor.SetCurrentView(oldView)
        End If
        Return ret
    End Function

End Class
