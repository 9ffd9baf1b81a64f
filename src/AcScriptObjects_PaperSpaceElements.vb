Imports Autodesk
Imports Autodesk.Aec
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.IO.Directory
Imports System.ComponentModel
Imports TORTERIO.TORTERIOAcadConn


''' <summary>
''' Counts all entities in paper space and adds a screenshot and the handle of the first one.
''' </summary>
<System.Serializable()> Public Class AcScriptObjects_PaperSpaceElements
    Inherits TORTERIO.CBox.CBoxBase


    ''' <summary>
    ''' Parameterless constructor that does no setup; the behaviour comes from the overridden
    ''' members and the base class.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' This name is also passed as the message source when executeFunction reports an
            ' exception.
            Return "Papierbereichs Elemente"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Elemente im Papierbereich"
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
    ''' Path is not used, and nothing in the Try can throw, so this always returns True.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        initAssembly = False
        Try
            initAssembly = True
        Catch exp As System.Exception
            Debug.Print("")
        End Try
    End Function

    ''' <summary>
    ''' On success it writes one result row with the paper space entity count, and returns True
    ''' after the transaction and lock are released. On an exception it reports the message instead
    ''' and returns False, because the return value is never set on that path.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        ' Both start as Nothing so the Catch block disposes only what was acquired before the
        ' failure.
        Dim tr As Transaction = Nothing
        Dim docLock As DocumentLock = Nothing

        Try
            ' The passed-in document is replaced by the active one, so the check runs on the
            ' drawing currently in focus.
            AcadDoc = Core.Application.DocumentManager.MdiActiveDocument
            ' The lock is taken before the transaction starts and released after it ends.
            docLock = AcadDoc.LockDocument()
            tr = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim PSpc As BlockTableRecord = TORTERIOAcTools.getPaperSpace(tr, AcadDoc.Database, OpenMode.ForRead)

            Dim bmp As Drawing.Bitmap = Nothing
            Dim strHandle As String = Nothing
            ' The count, screenshot and handle below all come from this one list.
            Dim listElements = CheckBase.GetElements(Of Entity)(tr, PSpc, Nothing, False)

            '...resultate schreiben
            Dim ds As New DataSet
            Dim dt As New DataTable("")
            ds.Tables.Add(dt)
            dt.Columns.Add("Anzahl", GetType(String))
            Dim dr As DataRow = dt.NewRow
            ' The integer count goes into a String column, so 3 entities become the text "3".
            dr("Anzahl") = listElements.Count
            dt.Rows.Add(dr)

            '...screenshot eines elements
            If listElements.Count > 0 Then
                ' Only the first entity is captured. With an empty paper space, bmp and strHandle
                ' stay Nothing.
                bmp = CheckBase.TakeScreenshot(AcadDoc, listElements(0), Nothing, False)
                ' Hex gives the handle value in uppercase without a prefix, so a handle value of
                ' 679 becomes "2A7".
                strHandle = Hex(listElements(0).Handle.Value)
            End If

            ' The flag is True only when paper space holds at least one entity.
            WriteDoc.WriteElement(Me, ds, listElements.Count > 0, bmp, strHandle)

            ' Disposing without Commit aborts the transaction. The transaction ends before the
            ' lock is released.
            tr.Dispose()
            docLock.Dispose()
            executeFunction = True

        Catch ex As System.Exception
            ' These guards let cleanup run whichever step failed, including failures before the
            ' transaction or lock existed.
            If tr IsNot Nothing Then tr.Dispose()
            If docLock IsNot Nothing Then docLock.Dispose()
            TORTERIOTools.TORTERIOMessaging.MessageAdd2(ex.Message, Me.AcScriptItemName, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
    End Function
End Class
