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
''' Defines only the check's name, description and group. executeFunction is not overridden
''' here, so running it uses what CBoxBase provides.
''' </summary>
<System.Serializable()> Public Class AcScriptObjects_PaperSpaceElements
    Inherits TORTERIO.CBox.CBoxBase


    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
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
End Class
