' Tabulates the entity lists that CheckBase.GetElementsNotByLayer returns for model space.
' executeFunction locks the active document and reads model space inside a transaction. It turns
' the returned dictionary into a table with one row per key and its entity count. That table, an
' error flag, one bitmap and one hex handle are then passed to WriteDoc.WriteElement. The
' transaction and lock are released on both the success and the failure path.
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


''' <summary>
''' Reports, for each key returned by CheckBase.GetElementsNotByLayer, how many model-space
''' entities it lists, plus one screenshot and handle.
''' </summary>
<System.Serializable()> Public Class AcScriptObjects_NotByLayer
    Inherits TORTERIO.CBox.CBoxBase

    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Nicht von Layer"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Elemente mit Eigenschaften nicht von Layer"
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
            ' that is active at call time.
            AcadDoc = Core.Application.DocumentManager.MdiActiveDocument
            docLock = AcadDoc.LockDocument()
            tr = AcadDoc.Database.TransactionManager.StartTransaction()
            ' Model space is opened for read here; nothing in this check writes to it.
            Dim MSpc As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, AcadDoc.Database, OpenMode.ForRead)


            Dim bmp As Drawing.Bitmap = Nothing
            Dim strHandle As String = Nothing
            ' bErr becomes True once any key lists at least one entity, and it is the state flag
            ' handed to WriteElement.
            Dim bErr As Boolean = False

            Dim dic As Dictionary(Of String, List(Of Entity))

            dic = CheckBase.GetElementsNotByLayer(tr, MSpc)

            '...resultate schreiben
            Dim ds As New DataSet
            Dim dt As New DataTable("")
            ds.Tables.Add(dt)
            dt.Columns.Add("Eigenschaft", GetType(String))
            dt.Columns.Add("Anzahl", GetType(String))

            ' There is one row per key, in the dictionary's enumeration order. A key with an empty
            ' list still gets a row, with a count of 0.
            For Each kvp As KeyValuePair(Of String, List(Of Entity)) In dic
                Dim dr As DataRow = dt.NewRow
                dr("Eigenschaft") = kvp.Key
                dr("Anzahl") = kvp.Value.Count
                dt.Rows.Add(dr)

                If Not bErr AndAlso kvp.Value.Count > 0 Then
                    bErr = True
                End If

                'screenshot eines elements
                For Each ent As Entity In kvp.Value
                    ' Once bmp is set, the inner loop exits on its next entity. So only the first
                    ' entity of the first non-empty key is captured, and the loops for later keys
                    ' exit at once.
                    If bmp Is Nothing Then
                        bmp = CheckBase.TakeScreenshot(AcadDoc, ent, Nothing, False)
                        strHandle = Hex(ent.Handle.Value)
                    Else
                        Exit For
                    End If
                Next
            Next


            ' If the dictionary is empty, the table has no rows, bErr stays False, and bmp and
            ' strHandle are Nothing.
            WriteDoc.WriteElement(Me, ds, bErr, bmp, strHandle)

            ' Disposing without Commit aborts the transaction. It is released before the lock so
            ' that it ends while the document is still locked.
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
