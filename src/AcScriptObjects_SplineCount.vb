' Counts spline entities in model space and posts the count as an information message instead of
' writing a report table. executeFunction locks the active document and collects splines through
' CheckBase.GetElements inside a transaction. It posts the message, then releases the transaction
' and then the lock. On failure it posts the exception text instead.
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


<System.Serializable()> Public Class AcScriptObjects_SplineCount
    Inherits TORTERIO.CBox.CBoxBase


    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Splinesuche"
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Suche nach Splines"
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
            ' The passed document is replaced by the active one, so the count comes from the
            ' drawing that is active.
            AcadDoc = Core.Application.DocumentManager.MdiActiveDocument
            docLock = AcadDoc.LockDocument()
            tr = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim MSpc As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, AcadDoc.Database, OpenMode.ForWrite)

            Dim listSplines = CheckBase.GetElements(Of Spline)(tr, MSpc, Nothing, False)


            ' An empty result shows as "Splines in DWG: 0".
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Splines in DWG: " & listSplines.Count, Me.AcScriptItemName, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Information, True, Nothing)
            ' Disposing without Commit aborts the transaction, and nothing was changed. Disposing
            ' it before the lock keeps the whole transaction inside the locked span.
            tr.Dispose()
            docLock.Dispose()
            ' True means the count message was posted. The catch path leaves the default False.
            executeFunction = True

        Catch ex As System.Exception
            ' An exception, e.g. while collecting splines, ends the check without the count; the
            ' error is posted instead.
            If tr IsNot Nothing Then tr.Dispose()
            If docLock IsNot Nothing Then docLock.Dispose()
            TORTERIOTools.TORTERIOMessaging.MessageAdd2(ex.Message, Me.AcScriptItemName, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

    End Function

End Class
