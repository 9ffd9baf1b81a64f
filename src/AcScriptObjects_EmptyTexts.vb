' Counts model-space MText and DBText entities whose text is empty and writes the total as one row
' of a report table. executeFunction locks the active document and opens a transaction. It gathers
' both entity types through CheckBase.GetElements and keeps a bitmap and hex handle of the first
' empty text it finds, checking MText before DBText. The DataSet, a flag telling whether any empty
' text exists, the bitmap and the handle then go together to WriteDoc.WriteElement. The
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


<System.Serializable()> Public Class AcScriptObjects_EmptyTexts
    Inherits TORTERIO.CBox.CBoxBase


    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Leere Texte"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Leere Texte"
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
    ''' Returns True for any Path. The argument is not read and nothing is loaded.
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
            ' The Document argument is overwritten with the active document, so the check inspects
            ' the drawing that is currently active, whatever was passed in.
            AcadDoc = Core.Application.DocumentManager.MdiActiveDocument
            ' The lock is taken before the transaction starts and released after the transaction
            ' is disposed, so the transaction runs wholly under the lock.
            docLock = AcadDoc.LockDocument()
            tr = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim MSpc As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, AcadDoc.Database, OpenMode.ForWrite)

            Dim listMtexte = CheckBase.GetElements(Of MText)(tr, MSpc, Nothing, False)
            Dim listMtexteEmpty As New List(Of MText)
            Dim bmp As Drawing.Bitmap = Nothing
            Dim strHandle As String = Nothing
            For Each tm As MText In listMtexte
                ' Text made only of spaces is not counted.
                If tm IsNot Nothing AndAlso String.IsNullOrEmpty(tm.Text) Then
                    listMtexteEmpty.Add(tm)
                    ' Only the first empty text gets a screenshot; later matches are only counted.
                    If bmp Is Nothing Then
                        bmp = CheckBase.TakeScreenshot(AcadDoc, tm, Nothing, False)
                        ' Hex turns the handle value into hex text, e.g. 255 gives "FF".
                        strHandle = Hex(tm.Handle.Value)
                    End If
                End If
            Next

            Dim listText = CheckBase.GetElements(Of DBText)(tr, MSpc, Nothing, False)
            Dim listTextEmpty As New List(Of DBText)
            For Each tm As DBText In listText
                If tm IsNot Nothing AndAlso String.IsNullOrEmpty(tm.TextString) Then
                    listTextEmpty.Add(tm)
                    ' bmp can still be Nothing here only if no empty MText was found, so a DBText
                    ' supplies the screenshot only in that case.
                    If bmp Is Nothing Then
                        bmp = CheckBase.TakeScreenshot(AcadDoc, tm, Nothing, False)
                        strHandle = Hex(tm.Handle.Value)
                    End If
                End If
            Next


            '...resultate schreiben

            Dim ds As New DataSet
            Dim dt As New DataTable("")
            ds.Tables.Add(dt)
            dt.Columns.Add("Anzahl", GetType(String))

            Dim dr As DataRow
            dr = dt.NewRow
            ' The single row holds the sum of both lists, e.g. 2 empty MText and 3 empty DBText
            ' give 5. A zero is written too, so the row exists even when nothing was found.
            dr("Anzahl") = listTextEmpty.Count + listMtexteEmpty.Count
            dt.Rows.Add(dr)
            ' The flag is True when either list is non-empty. With no empty texts, bmp and
            ' strHandle stay Nothing and are passed to WriteElement as Nothing.
            Dim bMessageState As Boolean = listTextEmpty.Count > 0 OrElse listMtexteEmpty.Count > 0
            WriteDoc.WriteElement(Me, ds, bMessageState, bmp, strHandle)

            ' Disposing without Commit aborts the transaction, and this method changes nothing in
            ' the database. The transaction is disposed before the lock is released.
            tr.Dispose()
            docLock.Dispose()
            executeFunction = True

        Catch ex As System.Exception
            ' Any exception ends the check with no report entry: the transaction and lock are
            ' released, the error is posted as a message and the check returns False.
            If tr IsNot Nothing Then tr.Dispose()
            If docLock IsNot Nothing Then docLock.Dispose()
            TORTERIOTools.TORTERIOMessaging.MessageAdd2(ex.Message, Me.AcScriptItemName, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Function


End Class
