' Counts model-space entities that match a layer-name filter and an element type, both settable in
' a property grid. It reports the count together with one bitmap and hex handle. executeFunction
' turns pLayerName into a layer list with CheckBase.LayersToList. It then calls
' CheckBase.GetElements with the type list chosen by pElementTyp, that layer list, and flags
' derived from the two invert options. The one-row table, a flag that is True when anything
' matched, the bitmap and the handle go to WriteDoc.WriteElement. The transaction and lock are
' released on success and on failure.
Imports Autodesk
Imports Autodesk.Aec
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.IO.Directory
Imports System.ComponentModel
Imports TORTERIO.TORTERIOAcadConn


<System.Serializable()> Public Class AcScriptObjects_WrongElementOnLayer
    Inherits TORTERIO.CBox.CBoxBase

    ''' <summary>
    ''' This is the default layer filter handed to LayersToList. It is also written verbatim into
    ''' the report's Layer column.
    ''' </summary>
    Dim pLayerName As String = "????????-G*"
    ''' <summary>
    ''' The default type is Polyline. A value matched by no Case below leaves the result list empty,
    ''' so the report shows 0.
    ''' </summary>
    Dim pElementTyp As CheckBase.ElementType = CheckBase.ElementType.Polyline
    ''' <summary>
    ''' Both invert options start False, so by default the type flag passed to GetElements is True
    ''' and the layer flag is False.
    ''' </summary>
    Dim pInvertLayer As Boolean = False
    Dim pInvertElementType As Boolean = False

    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Elemente auf falschem Layer"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Elemente auf falschem Layer"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return "Prüfung"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Each of these four properties only reads or writes its backing field, which executeFunction
    ''' reads at run time. The attributes place them in a property grid under Function-Details.
    ''' </summary>
    <Browsable(True), DisplayName("01 Layername")> _
    <Description("Name des Layers")> _
    <Category("Function-Details")> _
    Public Property LayerName As String
        Get
            LayerName = pLayerName
        End Get
        Set(value As String)
            pLayerName = value
        End Set
    End Property

    <Browsable(True), DisplayName("02 Elementtyp")> _
    <Description("Art von Element")> _
    <Category("Function-Details")> _
    Public Property ElementTyp As CheckBase.ElementType
        Get
            ElementTyp = pElementTyp
        End Get
        Set(value As CheckBase.ElementType)
            pElementTyp = value
        End Set
    End Property

    <Browsable(True), DisplayName("03 Layer invertieren")> _
    <Description("Layerfilter invertieren")> _
    <Category("Function-Details")> _
    Public Property InvertLayer As Boolean
        Get
            InvertLayer = pInvertLayer
        End Get
        Set(value As Boolean)
            pInvertLayer = value
        End Set
    End Property

    <Browsable(True), DisplayName("04 Elementtyp invertieren")> _
    <Description("Elementtyp invertieren")> _
    <Category("Function-Details")> _
    Public Property InvertElementType As Boolean
        Get
            InvertElementType = pInvertElementType
        End Get
        Set(value As Boolean)
            pInvertElementType = value
        End Set
    End Property

    Public Overrides Function initAssembly(Path As String) As Boolean
        initAssembly = False
        Try
            initAssembly = True
        Catch exp As System.Exception
            Debug.Print("")
        End Try
    End Function


    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim tr As Transaction = Nothing
        Dim docLock As DocumentLock = Nothing

        Try
            ' The passed document is replaced by the active one, so the check runs on the drawing
            ' that is active.
            AcadDoc = Core.Application.DocumentManager.MdiActiveDocument
            docLock = AcadDoc.LockDocument()
            tr = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim MSpc As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, AcadDoc.Database, OpenMode.ForWrite)

            Dim listSearchResults As New List(Of Entity)
            ' The layer list is built once and shared by every GetElements call in the Select
            ' below.
            Dim listLayers = CheckBase.LayersToList(tr, AcadDoc.Database, pLayerName)

            ' Every Case passes Not pInvertElementType as the type flag and InvertLayer as the
            ' layer flag, so setting InvertElementType turns the type flag from True to False.
            Select Case pElementTyp
                Case CheckBase.ElementType.Block
                    listSearchResults.AddRange(CheckBase.GetElements(tr, MSpc, New List(Of Type)(New Type() {GetType(BlockReference)}), listLayers, Not pInvertElementType, InvertLayer))
                Case CheckBase.ElementType.Hatch
                    listSearchResults.AddRange(CheckBase.GetElements(tr, MSpc, New List(Of Type)(New Type() {GetType(Hatch)}), listLayers, Not pInvertElementType, InvertLayer))
                Case CheckBase.ElementType.Polyline
                    listSearchResults.AddRange(CheckBase.GetElements(tr, MSpc, New List(Of Type)(New Type() {GetType(Polyline)}), listLayers, Not pInvertElementType, InvertLayer))
                Case CheckBase.ElementType.PolylineClosed
                    ' The first call uses the same type flag as the other Cases. Without
                    ' inversion, a second call with the flag False is appended, so the candidates
                    ' combine the results for both flag values. With inversion, only the first
                    ' call runs, and it already passes False.
                    Dim listSearchTemp As List(Of Entity) = CheckBase.GetElements(tr, MSpc, New List(Of Type)(New Type() {GetType(Polyline)}), listLayers, Not pInvertElementType, InvertLayer)
                    If Not pInvertElementType Then
                        listSearchTemp.AddRange(CheckBase.GetElements(tr, MSpc, New List(Of Type)(New Type() {GetType(Polyline)}), listLayers, False, InvertLayer))
                    End If

                    ' A Polyline candidate is kept only when it is open, and any other entity is
                    ' kept as is. For example, an open polyline, a closed polyline and a hatch
                    ' yield the open polyline and the hatch.
                    For Each d As Entity In listSearchTemp
                        If d IsNot Nothing Then
                            If TypeOf d Is Polyline Then
                                If Not CType(d, Polyline).Closed Then
                                    listSearchResults.Add(d)
                                End If
                            Else
                                listSearchResults.Add(d)
                            End If
                        End If
                    Next
                Case CheckBase.ElementType.Text
                    ' The Text case passes both MText and DBText in one type list.
                    listSearchResults.AddRange(CheckBase.GetElements(tr, MSpc, New List(Of Type)(New Type() {GetType(MText), GetType(DBText)}), listLayers, Not pInvertElementType, InvertLayer))
                Case CheckBase.ElementType.Solid
                    listSearchResults.AddRange(CheckBase.GetElements(tr, MSpc, New List(Of Type)(New Type() {GetType(Solid)}), listLayers, Not pInvertElementType, InvertLayer))
                Case CheckBase.ElementType.Bemassung
                    listSearchResults.AddRange(CheckBase.GetElements(tr, MSpc, New List(Of Type)(New Type() {GetType(Dimension)}), listLayers, Not pInvertElementType, InvertLayer))
                Case CheckBase.ElementType.Spline
                    listSearchResults.AddRange(CheckBase.GetElements(tr, MSpc, New List(Of Type)(New Type() {GetType(Spline)}), listLayers, Not pInvertElementType, InvertLayer))
            End Select


            '...resultate schreiben
            Dim ds As New DataSet
            Dim dt As New DataTable("")
            ds.Tables.Add(dt)
            dt.Columns.Add("Layer", GetType(String))
            dt.Columns.Add("Anzahl", GetType(String))

            Dim dr As DataRow
            dr = dt.NewRow
            ' The Layer column gets the filter pattern as entered, not the names of the layers it
            ' matched.
            dr("Layer") = pLayerName
            ' The count is written even when it is zero.
            dr("Anzahl") = listSearchResults.Count
            dt.Rows.Add(dr)

            Dim bmp As Drawing.Bitmap = Nothing
            Dim strHandle As String = Nothing
            Dim bMessageState As Boolean = listSearchResults.Count > 0
            '...screenshot eines elements
            For Each ent As Entity In listSearchResults
                ' Only the first result gets a screenshot; the loop exits on the second element.
                If bmp Is Nothing Then
                    bmp = CheckBase.TakeScreenshot(AcadDoc, ent, Nothing, False)
                    ' The handle as hex text, e.g. handle value 4096 gives "1000".
                    strHandle = Hex(ent.Handle.Value)
                Else
                    Exit For
                End If
            Next

            WriteDoc.WriteElement(Me, ds, bMessageState, bmp, strHandle)
            ' Disposing without Commit aborts the transaction, and nothing was changed. It is
            ' released before the lock.
            tr.Dispose()
            docLock.Dispose()
            executeFunction = True
        Catch ex As System.Exception
            ' Any exception ends the check with no report entry; the error is posted.
            If tr IsNot Nothing Then tr.Dispose()
            If docLock IsNot Nothing Then docLock.Dispose()
            TORTERIOTools.TORTERIOMessaging.MessageAdd2(ex.Message, Me.AcScriptItemName, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try


    End Function


End Class
