' Searches model-space MText and DBText for a substring, ignoring case, and reports the search
' text together with the number of hits. The SearchText property fills pSearchText, which
' executeFunction reads when it runs. executeFunction locks the active document and collects both
' text types inside a transaction. It keeps a bitmap and hex handle of the first hit and passes
' the one-row table, a hit flag, the bitmap and the handle to WriteDoc.WriteElement. The
' transaction and lock are released on success and on failure.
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


<System.Serializable()> Public Class AcScriptObjects_SearchInText
    Inherits TORTERIO.CBox.CBoxBase

    ''' <summary>
    ''' Holds the search text for executeFunction. It is Nothing until SearchText is assigned.
    ''' </summary>
    Dim pSearchText As String


    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Textsuche"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Suche in Texten"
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
    ''' The attributes expose the property in a property grid, with the shown label, under the
    ''' Function-Details category.
    ''' </summary>
    <Browsable(True), DisplayName("01 Suchtext")> _
    <Description("Suchtext")> _
    <Category("Function-Details")> _
    Public Property SearchText As String
        Get
            SearchText = pSearchText
        End Get
        Set(value As String)
            pSearchText = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True for any Path; Path is not read.
    ''' </summary>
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
            ' The passed document is replaced by the active one, so the search always runs on the
            ' drawing that is active.
            AcadDoc = Core.Application.DocumentManager.MdiActiveDocument
            docLock = AcadDoc.LockDocument()
            tr = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim MSpc As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, AcadDoc.Database, OpenMode.ForWrite)

            Dim bmp As Drawing.Bitmap = Nothing
            Dim strHandle As String = Nothing

            Dim listMtexte = CheckBase.GetElements(Of MText)(tr, MSpc, Nothing, False)

            Dim listMtexteSearchText As New List(Of MText)
            For Each d As MText In listMtexte
                ' MText.Text is the plain text without format codes, so codes do not break a
                ' match. If pSearchText is Nothing, ToLower throws and the catch ends the
                ' check with no report entry, posts the error and returns False. An empty
                ' search text matches every text.
                If d IsNot Nothing AndAlso d.Text.ToLower.Contains(pSearchText.ToLower) Then
                    listMtexteSearchText.Add(d)
                    ' Only the first hit gets a screenshot. MText is scanned first, so an MText
                    ' hit takes priority over any DBText hit.
                    If bmp Is Nothing Then
                        bmp = CheckBase.TakeScreenshot(AcadDoc, d, Nothing, False)
                        strHandle = Hex(d.Handle.Value)
                    End If
                End If
            Next

            Dim listText = CheckBase.GetElements(Of DBText)(tr, MSpc, Nothing, False)
            Dim listTextSearchText As New List(Of DBText)
            For Each d As DBText In listText
                ' DBText is matched on TextString. A Nothing TextString throws here, and the
                ' check then ends with no report entry, as above.
                If d IsNot Nothing AndAlso d.TextString.ToLower.Contains(pSearchText.ToLower) Then
                    listTextSearchText.Add(d)
                    ' bmp can still be Nothing here only if no MText matched.
                    If bmp Is Nothing Then
                        bmp = CheckBase.TakeScreenshot(AcadDoc, d, Nothing, False)
                        strHandle = Hex(d.Handle.Value)
                    End If
                End If
            Next

            '...resultate schreiben
            Dim ds As New DataSet
            Dim dt As New DataTable("")
            ds.Tables.Add(dt)
            dt.Columns.Add("Suchtext", GetType(String))
            dt.Columns.Add("Anzahl", GetType(String))

            Dim dr As DataRow
            dr = dt.NewRow
            ' The table echoes the search text next to the total. For example, a search for "abc"
            ' with one MText "xABCy" and two matching DBText gives the row abc with 3.
            dr("Suchtext") = pSearchText
            dr("Anzahl") = listTextSearchText.Count + listMtexteSearchText.Count
            dt.Rows.Add(dr)
            ' The flag is True when either list has a hit. With no hits, bmp and strHandle stay
            ' Nothing.
            Dim bMessageState As Boolean = listTextSearchText.Count > 0 OrElse listMtexteSearchText.Count > 0
            WriteDoc.WriteElement(Me, ds, bMessageState, bmp, strHandle)

            ' Disposing without Commit aborts the transaction, and nothing was changed. It is
            ' released before the lock.
            tr.Dispose()
            docLock.Dispose()
            executeFunction = True

        Catch ex As System.Exception
            ' Cleanup mirrors the success path: the transaction first, then the lock, each only if
            ' it was created before the failure.
            If tr IsNot Nothing Then tr.Dispose()
            If docLock IsNot Nothing Then docLock.Dispose()
            TORTERIOTools.TORTERIOMessaging.MessageAdd2(ex.Message, Me.AcScriptItemName, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try



    End Function


End Class
