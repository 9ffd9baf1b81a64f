' Defines five plug-in classes derived from CBoxBase that inspect the active AutoCAD drawing and
' feed a Word report. Four of them run the same executeFunction pattern: take the active document,
' lock it, start a transaction, gather entities or file data, put the results into a one-table
' DataSet, and pass it to WriteDoc.WriteElement with a completeness flag and an optional
' screenshot and entity handle. AcScriptObjects_CreateReport then calls WriteDoc.CreateReport to
' turn those gathered results into a DOCX copied from a template, so it has to run after the
' checks. In each executeFunction the transaction is disposed without Commit, so the checks read
' the drawing but leave it unchanged. Exceptions are caught and reported through
' TORTERIOMessaging, and the method then returns False.
Imports System.Drawing

''' <summary>
''' Marked serializable so an instance's field values, such as the configured layer names, can be
''' serialized along with the object.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_BlockCheck
    Inherits CBoxBase

    ''' <summary>
    ''' Default block layer; executeFunction passes it unchanged to GetBlkFromLayer as the layer
    ''' filter.
    ''' </summary>
    Private pBlockLayer As String = "ARRAEINF-B-------4--"
    ''' <summary>
    ''' This one layer setting filters both the polylines and the hatches, so all three
    ''' polyline-side rows report the same layer.
    ''' </summary>
    Private pPolyLayer As String = "ARRARAID-G------00--"
    ''' <summary>
    ''' Backing value of DisplayText; executeFunction does not read it.
    ''' </summary>
    Private pDisplayText As String = "Raumblock"
    ''' <summary>
    ''' This name is also passed as the message source when executeFunction reports an exception.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "BlockCheck"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Anzahl der Blöcke und dazugehörige Polylinien"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return "Prüfung"
        End Get
    End Property
    ''' <summary>
    ''' Fixed at True, so this check cannot be turned off through this property.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The numeric prefix in each DisplayName ("01", "02", "03") sets the order of these settings,
    ''' because a property grid sorts entries alphabetically by display name within a category.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("01 Anzeigetxt"), System.ComponentModel.Description("Anzeigetext"), System.ComponentModel.Category("Function-Details")>
    Public Property DisplayText As String
        Get
            Return pDisplayText
        End Get
        Set(value As String)
            pDisplayText = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("02 Blocklayer"), System.ComponentModel.Description("Layer auf dem der Block liegt"), System.ComponentModel.Category("Function-Details")>
    Public Property BlockLayer As String
        Get
            Return pBlockLayer
        End Get
        Set(value As String)
            pBlockLayer = value
        End Set
    End Property
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("03 Polylinienlayer"), System.ComponentModel.Description("Layer auf dem die Polylinie liegt"), System.ComponentModel.Category("Function-Details")>
    Public Property PolyLayer As String
        Get
            Return pPolyLayer
        End Get
        Set(value As String)
            pPolyLayer = value
        End Set
    End Property

    ''' <summary>
    ''' Needs no initialisation and returns True; the Path argument is not used.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim ret As Boolean = False
        Try

            ret = True
        Catch ex As Exception
            Debug.Print("")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Result is True only if the whole pass, including WriteElement, completes without an
    ''' exception; otherwise ret keeps its default False.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim ret As Boolean
        Dim t As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Try
            ' The document passed in is replaced by the active document, so the check always runs
            ' on whichever drawing is active.
            AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            docLock = AcadDoc.LockDocument() 'Für Datenänderung benötigt
            ' The transaction is only disposed, never committed; since the entities are only read,
            ' aborting changes nothing.
            t = AcadDoc.Database.TransactionManager.StartTransaction()
            'Hole ModelSpace
            Dim MSpc As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(t, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            ' Model space was opened ForRead, which is enough for these layer filters because they
            ' only read entities.
            Dim br As List(Of Autodesk.AutoCAD.DatabaseServices.BlockReference) = CheckBase.GetBlkFromLayer(t, MSpc, pBlockLayer)
            Dim listPoly As List(Of Autodesk.AutoCAD.DatabaseServices.Polyline) = CheckBase.GetPolyFromLayer(t, MSpc, pPolyLayer)
            ' Hatches are taken from the polyline layer as well, so the report shows them next to
            ' the polylines on that layer.
            Dim listSchraff As List(Of Autodesk.AutoCAD.DatabaseServices.Hatch) = CheckBase.GetHatchFromLayer(t, MSpc, pPolyLayer)
            Dim listPolyUngeschl As New List(Of Autodesk.AutoCAD.DatabaseServices.Polyline)
            ' Open polylines are a subset of listPoly, not a separate group; with 5 polylines of
            ' which 2 are open, the rows read 5 and 2.
            For Each poly As Autodesk.AutoCAD.DatabaseServices.Polyline In listPoly
                If poly.Closed = False Then
                    listPolyUngeschl.Add(poly)
                End If
            Next

            'WRITE DOC-ENTRIES
            Dim oDataSet As New Data.DataSet()
            ' The table is unnamed; it is used only as the single table of the DataSet given to
            ' WriteElement.
            Dim overview As New Data.DataTable("")
            oDataSet.Tables.Add(overview)
            'OVERVIEW
            'COLUMNS
            overview.Columns.Add("Typ", GetType(String))
            overview.Columns.Add("Layer", GetType(String))
            overview.Columns.Add("Anzahl", GetType(String))
            ' Rows are added in a fixed order: polylines, hatches, open polylines, blocks.
            Dim dRow_overview As DataRow = overview.NewRow()
            dRow_overview("Typ") = "Polylinie"
            dRow_overview("Layer") = pPolyLayer
            dRow_overview("Anzahl") = listPoly.Count
            overview.Rows.Add(dRow_overview)

            dRow_overview = overview.NewRow()
            dRow_overview("Typ") = "Schraffur"
            dRow_overview("Layer") = pPolyLayer
            dRow_overview("Anzahl") = listSchraff.Count
            overview.Rows.Add(dRow_overview)

            dRow_overview = overview.NewRow()
            dRow_overview("Typ") = "nicht geschl. Polylinie"
            dRow_overview("Layer") = pPolyLayer
            dRow_overview("Anzahl") = listPolyUngeschl.Count
            overview.Rows.Add(dRow_overview)

            dRow_overview = overview.NewRow()
            dRow_overview("Typ") = "Block"
            dRow_overview("Layer") = pBlockLayer
            dRow_overview("Anzahl") = br.Count
            overview.Rows.Add(dRow_overview)

            ' Hatch count is not part of this test, so a layer holding only 3 hatches and no
            ' blocks or polylines yields False; open polylines are already counted in listPoly, so
            ' the third term cannot add a case the second misses.
            Dim writeCmplt As Boolean = br.Count > 0 OrElse listPoly.Count > 0 OrElse listPolyUngeschl.Count > 0

            ' No screenshot or handle is supplied for this check, so both trailing arguments are
            ' Nothing.
            WriteDoc.WriteElement(Me, oDataSet, writeCmplt, Nothing, Nothing)

            ' The transaction is disposed before the lock so the database work ends while the
            ' document is still locked.
            t.Dispose()
            docLock.Dispose()
            ret = True
        Catch ex As Exception
            ' Either object may still be Nothing if the exception came from getting the document,
            ' taking the lock or starting the transaction, so each is disposed only if it was
            ' created.
            If t IsNot Nothing Then
                t.Dispose()
            End If
            If docLock IsNot Nothing Then
                docLock.Dispose()
            End If
            TORTERIOTools.TORTERIOMessaging.MessageAdd2(ex.Message, Me.AcScriptItemName, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        Return ret
    End Function

End Class

''' <summary>
''' Reports file-system data of the drawing file (name, folder, size, times, attributes) as one row;
''' it reads no entities.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DefaultInfo
    Inherits CBoxBase

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Grundinformationen"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Grundinformationen der Zeichnung"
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
    ''' Needs no initialisation and returns True; Path is ignored.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim ret As Boolean = False
        Try

            ret = True
        Catch ex As Exception
            Debug.Print("")
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Returns True once the file row has been handed to WriteElement; any failure while reading
    ''' the file data leads to the catch block and False.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim ret As Boolean
        Dim t As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Try
            AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            docLock = AcadDoc.LockDocument() 'Für Datenänderung benötigt
            t = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim MSpc As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(t, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

            ' The document name is used as the drawing's file path; if no such file exists on
            ' disk, FileInfo.Length throws FileNotFoundException, and the catch block reports the
            ' error.
            Dim dwgFile As String = AcadDoc.Name
            Dim oFI As System.IO.FileInfo = New System.IO.FileInfo(dwgFile)
            Dim oFIAttrib = oFI.Attributes
            Dim oFICreated = oFI.CreationTime
            Dim oFIAccessed = oFI.LastAccessTime
            Dim oFIChanged = oFI.LastWriteTime
            ' Bytes are divided by 1024 and rounded to two decimals, so 2000 bytes gives 1.953125
            ' and the text "1.95 KB"; CStr uses the current culture's decimal separator, for
            ' example "1,95 KB" under a German culture.
            Dim oFISize = CStr(Math.Round(oFI.Length / 1024, 2)) & " KB"
            Dim oFIName = oFI.Name
            ' Directory.FullName supplies the folder path without the file name, which goes in the
            ' separate Name column.
            Dim oFIDirectory = oFI.Directory.FullName

            'WRITE DOC-ENTRIES
            Dim oDataSet As New Data.DataSet()
            Dim overview As New Data.DataTable("")
            oDataSet.Tables.Add(overview)
            'OVERVIEW
            'COLUMNS
            overview.Columns.Add("Name", GetType(String))
            overview.Columns.Add("Pfad", GetType(String))
            overview.Columns.Add("Größe", GetType(String))
            overview.Columns.Add("Erstellt", GetType(String))
            overview.Columns.Add("Geöffnet", GetType(String))
            overview.Columns.Add("Geschrieben", GetType(String))
            overview.Columns.Add("Attribute", GetType(String))
            Dim dRow_overview As DataRow = overview.NewRow()
            dRow_overview("Name") = oFIName
            dRow_overview("Pfad") = oFIDirectory
            dRow_overview("Größe") = oFISize
            ' The date values and the FileAttributes value go into String columns, so they are
            ' stored as text in the default format, for example "ReadOnly, Archive" for combined
            ' attributes.
            dRow_overview("Erstellt") = oFICreated
            dRow_overview("Geöffnet") = oFIAccessed
            dRow_overview("Geschrieben") = oFIChanged
            dRow_overview("Attribute") = oFIAttrib
            overview.Rows.Add(dRow_overview)

            ' This check has no failure condition, so its result is always flagged as complete.
            Dim writeCmplt As Boolean = True
            WriteDoc.WriteElement(Me, oDataSet, writeCmplt, Nothing, Nothing)

            t.Dispose()
            docLock.Dispose()
            ret = True
        Catch ex As Exception
            If t IsNot Nothing Then
                t.Dispose()
            End If
            If docLock IsNot Nothing Then
                docLock.Dispose()
            End If
            TORTERIOTools.TORTERIOMessaging.MessageAdd2(ex.Message, Me.AcScriptItemName, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        Return ret
    End Function


End Class

''' <summary>
''' Writes the results gathered by the earlier checks into a DOCX file copied from a template; it
''' reads no entities.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_CreateReport
    Inherits CBoxBase

#Region "Constructor"

#End Region

#Region "PlugIn Constants"
    ''' <summary>
    ''' Placeholder token, matched case-insensitively and only at the start of the report file name,
    ''' which is replaced by the drawing's path without its extension.
    ''' </summary>
    Private pFileName_DWGNameReplacement As String = "<<DrawingName>>"
    ''' <summary>
    ''' Default report name, which puts the report next to the drawing under the drawing's name.
    ''' </summary>
    Private pFileName As String = pFileName_DWGNameReplacement & ".docx"
    ''' <summary>
    ''' Default template path; a leading "." marks it as relative to the application directory, and
    ''' it is resolved both in the setter and again in executeFunction.
    ''' </summary>
    Private pTemplateFilename As String = "..\OENorm_Vorlage.docx"
#End Region

#Region "Name and Description of PlugIn"
    ''' <summary>
    ''' Language is chosen by prefix, so any code starting with "DE" (case-insensitive) gets the
    ''' German text and every other code gets English.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Bericht erstellen/ausgeben (aus vorhergehenden Tests)"
            Else
                Return "Report build/save (from previous tests)"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Bericht schreiben (aus vorhergehenden Tests)"
            Else
                Return "Report write (from previous tests)"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name comes from a shared constant indexed by the numeric language code, so
            ' this plug-in is grouped with the dimension check that refers to it.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Bericht erstellen/ausgeben (aus vorhergehenden Tests)"
            Else
                Return "Report build/save (from previous tests)"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the long help text: a summary line, one blank line, then the template note; vbCrLf
    ''' followed by vbCrLf &amp; text gives the blank line between them.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tmpDesLong As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            tmpDesLong = "Diese Funktion exportiert die bisher gesammelten Prüfungsergebnisse in eine Word-Datei (DOCX)."
            tmpDesLong += vbCrLf
            tmpDesLong += vbCrLf & "Es kann optional eine Vorlage-DOCX angegeben werden, dann wird diese Vorlage zuerst kopiert (samt Einstellungen wie Kopfzeile und Fußzeile) und nachfolgend mit den Berichtsergebnissen ausgefüllt."
        Else
            tmpDesLong = "This function reports all analyzation results from previous check-functions into a word-file (DOCX)."
            tmpDesLong += vbCrLf
            tmpDesLong += vbCrLf & "Optional a template file can be chosen, this will be copied (including all settings like footer, header, logo, ...) and then filled with the analysation results."
        End If
        Return tmpDesLong
    End Function

#End Region

#Region "Serialization"
    ''' <summary>
    ''' Needs no initialisation and returns True; Path is ignored.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim ret As Boolean = False
        Try
            ret = True
        Catch ex As Exception
            Debug.Print("")
        End Try
        Return ret
    End Function 'Init Assembly
#End Region

    ''' <summary>
    ''' Validation runs as a chain on tmpInputValid: template check, then report name check, then
    ''' directory check. The first failure posts one message and skips the remaining checks and the
    ''' write, and the method then returns False. It returns True only when CreateReport completes
    ''' without throwing.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim tmpRet As Boolean
        Try
            'READ VALIDATE INPUT
            Dim tmpInputValid As Boolean = True
            Dim tmpTemplateFilename As String = pTemplateFilename
            If tmpInputValid = True Then
                ' Relative templates are resolved against the application directory at run time,
                ' because the setter stores the relative form as entered.
                If tmpTemplateFilename.StartsWith(".") = True Then
                    tmpTemplateFilename = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, tmpTemplateFilename)
                End If
                If My.Computer.FileSystem.FileExists(tmpTemplateFilename) = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Vorlagendateiname nicht gültig, Datei existiert nicht ('" & tmpTemplateFilename & "'), Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Template Filename not valid, file does not exist ('" & tmpTemplateFilename & "'), function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    tmpInputValid = False
                End If
            End If

            ' Works on a local copy so the placeholder in pFileName stays intact for the next run.
            Dim tmpReportFilename As String = pFileName 'Datei z.B. C:\Ausgabe.docx
            If tmpInputValid = True Then
                ' A name that is blank or does not end in ".docx" (case-insensitive) is rejected
                ' here, even if it was loaded without going through the setter.
                If tmpReportFilename.Trim.Length > 0 AndAlso tmpReportFilename.ToUpper.EndsWith(".DOCX") = True Then
                    ' The placeholder is recognised only as a prefix, so
                    ' "Report_<<DrawingName>>.docx" is used literally.
                    If tmpReportFilename.ToUpper.StartsWith(pFileName_DWGNameReplacement.ToUpper) = True Then
                        Dim tmpDWGFilename As String = AcadDoc.Database.Filename 'Datei z.B. C:\ausgabe.dwg
                        ' If the drawing has no file on disk, no replacement is made and the
                        ' placeholder stays in the name.
                        If My.Computer.FileSystem.FileExists(tmpDWGFilename) Then
                            ' Left drops the last four characters (".dwg") and Mid keeps
                            ' everything after the 15-character placeholder; C:\Plans\House.dwg
                            ' with "<<DrawingName>>_Report.docx" gives C:\Plans\House_Report.docx.
                            tmpReportFilename = Left(tmpDWGFilename, tmpDWGFilename.Length - 4) & Mid(tmpReportFilename, pFileName_DWGNameReplacement.Length + 1) 'z.B. C:\Ausgabe.docx
                        End If
                    End If
                    'Does the directory for the REPORT exist?
                    If My.Computer.FileSystem.DirectoryExists(My.Computer.FileSystem.GetFileInfo(tmpReportFilename).DirectoryName) = False Then
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Verzeichnis für Report existiert nicht ('" & My.Computer.FileSystem.GetFileInfo(tmpReportFilename).DirectoryName & "'), Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Directory for Report Filename does not exist ('" & My.Computer.FileSystem.GetFileInfo(tmpReportFilename).DirectoryName & "'), function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                        tmpInputValid = False
                    End If
                Else
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Report Dateiname ungültig ('" & tmpReportFilename & "'), Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Report Filename not valid ('" & tmpReportFilename & "'), function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    tmpInputValid = False
                End If
            End If

            'WRITE
            If tmpInputValid = True Then
                ' Receives the resolved template path and the final report path; which results end
                ' up in the file depends on what the earlier WriteElement calls gathered.
                WriteDoc.CreateReport(tmpTemplateFilename, tmpReportFilename)
                tmpRet = True
            End If
        Catch ex As Exception
            ' Any exception, including one from resolving the report path, ends up here with the
            ' German or English wording and leaves tmpRet False.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Report nicht geschrieben (" & ex.Message & "), Funktion abgebrochen.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Report not written (" & ex.Message & "), function cancelled.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End Try
        Return tmpRet
    End Function

#Region "Function-Details (Parameter)"
    ''' <summary>
    ''' DefaultValue equals the field's initial value, so the grid treats the default name as
    ''' unchanged; the Editor attribute opens a DOCX save dialog instead of plain text entry.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
        System.ComponentModel.DefaultValue("<<DrawingName>>.docx"),
         System.ComponentModel.DisplayName("FileName (to save the report to)"),
        System.ComponentModel.Description("Name of report file." & vbCrLf & "If '<<DrawingName>>' is part of this value the destination file will automatically be created into the same folder as the drawing and the name of the drawing will be used as replacement to '<<DrawingName>>'." & vbCrLf & "Name der Reportdatei (DOCX). Wenn '<<DrawingName>>' Teil des Dateinamens ist, dann wird dieser Teil durch den Namen der DWG-Datei ersetzt, aus der heraus exportiert wird und die Datei wird in den Ordner abgelegt, in welcher auch die DWG-Datei gespeichert ist."),
         System.ComponentModel.Category("Function-Details"),
         System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DOCX_CREATE), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property ReportFileName As String
        Get
            Return pFileName
        End Get
        Set(value As String)
            ' Invalid input is refused with a message box and the old value is kept, so pFileName
            ' stays non-blank and ends in ".docx" whenever it is set through this property.
            If value.Trim.Length = 0 Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    MsgBox("Wert für 'Filenname' leer, ein Name muss angegeben sein.")
                Else
                    MsgBox("Value for 'Filenname' empty, not allowed.")
                End If
            ElseIf value.ToUpper.EndsWith(".DOCX") = False Then
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    MsgBox("Wert für 'Filenname' ungültig, Dateityp/-extension muss '.docx' sein.")
                Else
                    MsgBox("Value for 'Filenname' Not valid, extension has to be '.docx'.")
                End If
            Else
                pFileName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The Editor attribute opens a DOCX open dialog; the DefaultValue matches the initial relative
    ''' template path.
    ''' </summary>
    <System.ComponentModel.Browsable(True),
    System.ComponentModel.DefaultValue("..\OENorm_Vorlage.docx"),
     System.ComponentModel.DisplayName("Template filename"),
    System.ComponentModel.Description("Name of template, this file has all predefined header and footer and is used to create the report." & vbCrLf & "Vorlagendateiname für Bericht, diese Vorlage wird kopiert und nachfolgend ausgefüllt."),
     System.ComponentModel.Category("Function-Details"),
     System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DOCX_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property TemplateFileName As String
        Get
            Return pTemplateFilename
        End Get
        Set(value As String)
            ' A relative value must exist under the application directory and an absolute value
            ' must exist as given; otherwise a message box appears and the old value is kept.
            Dim tmpTemplateFilename As String = ""
            If value.StartsWith(".") = True Then
                tmpTemplateFilename = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, value)
                If My.Computer.FileSystem.FileExists(tmpTemplateFilename) = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        MsgBox("Wert für 'Template file' ungültig, Datei existiert nicht '" & tmpTemplateFilename & "'.")
                    Else
                        MsgBox("Value for 'Template file' invalid, file does not exist '" & tmpTemplateFilename & "'.")
                    End If
                Else
                    ' The relative form as entered is stored rather than the combined path, so
                    ' executeFunction resolves it again against the application directory.
                    pTemplateFilename = value
                End If
            Else
                If My.Computer.FileSystem.FileExists(value) = False Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        MsgBox("Wert für 'Template file' ungültig, Datei existiert nicht.")
                    Else
                        MsgBox("Value for 'Template file' invalid, file does not exist.")
                    End If
                Else
                    pTemplateFilename = value
                End If
            End If
        End Set
    End Property


#End Region

End Class

''' <summary>
''' Counts model-space dimensions whose text has been set and attaches a screenshot of the first one
''' found; the results reach the document only when the report plug-in runs afterwards.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_DimensionOverwrite
    Inherits CBoxBase

#Region "Name and Description of PlugIn"
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Bemaßungen überschrieben"
            Else
                Return "Dimensions overwritten"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Bemaßungen auf Überschreibung prüfen, ob Bemaßungswerte überschrieben wurden (also möglicherweise nicht mit dem gemessenen Wert übereinstimmen)"
            Else
                Return "Dimensions check for overwritten, verifies if dimensions have overwritten values (so the displayed value might differ from the real distance/angle/...).'"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Bemaßungen überschrieben"
            Else
                Return "Dimensions overwritten"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tmpDesLong As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            tmpDesLong = "Diese Funktion Überprüft, ob Bemaßungswerte überschrieben wurden (also möglicherweise nicht mit dem gemessenen Wert übereinstimmen)."
            tmpDesLong += vbCrLf
            tmpDesLong += vbCrLf & "Diese Funktion sammelt die Prüfergebnisse im Speicher, um diese auszugeben, muss die Funktion '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Bericht erstellen/ausgeben (aus vorhergehenden Tests)' nachfolgend ausgeführt werden."
        Else
            tmpDesLong = "This function verifies if dimensions have overwritten values (so the displayed value might differ from the real distance/angle/...)."
            tmpDesLong += vbCrLf
            tmpDesLong += vbCrLf & "This function stores the analyzation results in the memory, to export them into a word-file you have to run function '" & CBoxToolsCAD.CBoxConstants.CBoxGroupName_DWGSTRUCTURE(CBoxBase.LanguageCodeAsInt) & " ==> Report build/save (from previous tests)' after this module here so you get the DOCX-file created."
        End If
        Return tmpDesLong
    End Function

#End Region

#Region "Serialization"
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim ret As Boolean = False
        Try
            ret = True
        Catch ex As Exception
            Debug.Print("")
        End Try
        Return ret
    End Function 'Init Assembly
#End Region

    ''' <summary>
    ''' Returns True once the count has been handed to WriteElement; failures are reported and give
    ''' False.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim ret As Boolean
        Dim t As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Try
            AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            docLock = AcadDoc.LockDocument() 'Für Datenänderung benötigt
            t = AcadDoc.Database.TransactionManager.StartTransaction()
            Dim MSpc As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(t, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForWrite)

            ' Collects every Dimension in model space; the layer argument is Nothing here, unlike
            ' the layer-based helpers used by the other checks.
            Dim dimsAll As List(Of Autodesk.AutoCAD.DatabaseServices.Dimension) = CheckBase.GetElements(Of Autodesk.AutoCAD.DatabaseServices.Dimension)(t, MSpc, Nothing, False)
            Dim dimsOverwritten As New List(Of Autodesk.AutoCAD.DatabaseServices.Dimension)
            Dim bmp As Bitmap = Nothing
            Dim strHandle As String = Nothing
            For Each d As Autodesk.AutoCAD.DatabaseServices.Dimension In dimsAll
                ' An empty DimensionText means the dimension shows its measured value; any other
                ' text counts as overwritten, including one such as "<> mm" that still contains
                ' the measured-value marker.
                If d.DimensionText <> "" Then
                    dimsOverwritten.Add(d)
                    ' Only the first overwritten dimension is captured, which keeps a single image
                    ' per check no matter how many are found.
                    If bmp Is Nothing Then
                        bmp = CheckBase.TakeScreenshot(AcadDoc, d, Nothing, False)
                        ' The handle is written in hexadecimal, the form AutoCAD uses for handles,
                        ' so a value of 673 becomes "2A1".
                        strHandle = Hex(d.Handle.Value)
                    End If
                End If
            Next

            'WRITE DOC-ENTRIES
            Dim oDataSet As New Data.DataSet()
            Dim overview As New Data.DataTable("")
            oDataSet.Tables.Add(overview)
            'OVERVIEW
            'COLUMNS
            overview.Columns.Add("Anzahl", GetType(String))
            Dim dRow_overview As DataRow = overview.NewRow()
            ' One row with the count of overwritten dimensions, stored as text in the String
            ' column.
            dRow_overview("Anzahl") = dimsOverwritten.Count
            overview.Rows.Add(dRow_overview)


            ' With no overwritten dimensions the flag is False and bmp and strHandle are still
            ' Nothing.
            Dim writeCmplt As Boolean = dimsOverwritten.Count > 0
            WriteDoc.WriteElement(Me, oDataSet, writeCmplt, bmp, strHandle)

            t.Dispose()
            docLock.Dispose()
            ret = True
        Catch ex As Exception
            If t IsNot Nothing Then
                t.Dispose()
            End If
            If docLock IsNot Nothing Then
                docLock.Dispose()
            End If
            TORTERIOTools.TORTERIOMessaging.MessageAdd2(ex.Message, Me.AcScriptItemName, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        Return ret
    End Function

End Class

''' <summary>
''' Counts every model-space entity on one configurable layer and attaches a screenshot of the first
''' of them.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_ElementsOnLayer
    Inherits CBoxBase

    ''' <summary>
    ''' Default layer "0", which is the drawing's standard layer.
    ''' </summary>
    Private pLayerName As String = "0"
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            Return "Layerelemente"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            Return "Elemente auf Layer ?"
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
    ''' The setter stores any value unchanged; the name is passed directly to GetElementsFromLayer.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("01 Layername"), System.ComponentModel.Description("Name des Layers"), System.ComponentModel.Category("Function-Details")>
    Public Property LayerName As String
        Get
            Return pLayerName
        End Get
        Set(value As String)
            pLayerName = value
        End Set
    End Property


    ''' <summary>
    ''' Needs no initialisation and returns True; Path is ignored.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim ret As Boolean = False
        Try

            ret = True
        Catch ex As Exception
            Debug.Print("")
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' Returns True once the layer count has been handed to WriteElement; failures are reported and
    ''' give False.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim ret As Boolean
        Dim t As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
        Dim docLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
        Try
            AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            docLock = AcadDoc.LockDocument() 'Für Datenänderung benötigt
            t = AcadDoc.Database.TransactionManager.StartTransaction()
            'Hole ModelSpace
            Dim MSpc As Autodesk.AutoCAD.DatabaseServices.BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(t, AcadDoc.Database, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)
            Dim bmp As Bitmap = Nothing
            Dim strHandle As String = Nothing
            ' Model space was opened ForRead, which is enough for this check because entities are
            ' only read.
            Dim elemL As List(Of Autodesk.AutoCAD.DatabaseServices.Entity) = CheckBase.GetElementsFromLayer(t, MSpc, pLayerName)

            'WRITE DOC-ENTRIES
            Dim oDataSet As New Data.DataSet()
            Dim overview As New Data.DataTable("")
            oDataSet.Tables.Add(overview)
            'OVERVIEW
            'COLUMNS
            overview.Columns.Add("Layer", GetType(String))
            overview.Columns.Add("Anzahl", GetType(String))
            Dim dRow_overview As DataRow = overview.NewRow()
            dRow_overview("Layer") = pLayerName
            dRow_overview("Anzahl") = elemL.Count
            overview.Rows.Add(dRow_overview)

            'NUR EINEN BILDSCREENSHOT EINES ELEMENTS MACHEN
            For Each el As Autodesk.AutoCAD.DatabaseServices.Entity In elemL
                ' The first pass takes the screenshot and the second pass exits, so at most one
                ' image is made; with no elements, bmp and strHandle stay Nothing.
                If bmp Is Nothing Then
                    bmp = CheckBase.TakeScreenshot(AcadDoc, el, Nothing, False)
                    ' The handle is written in hexadecimal so it can be matched to the entity's
                    ' handle in AutoCAD.
                    strHandle = Hex(el.Handle.Value)
                Else
                    Exit For
                End If
            Next

            ' Any element on the layer marks the result complete; an empty layer gives False.
            Dim writeCmplt As Boolean = elemL.Count > 0
            WriteDoc.WriteElement(Me, oDataSet, writeCmplt, bmp, strHandle)

            t.Dispose()
            docLock.Dispose()
            ret = True
        Catch ex As Exception
            If t IsNot Nothing Then
                t.Dispose()
            End If
            If docLock IsNot Nothing Then
                docLock.Dispose()
            End If
            TORTERIOTools.TORTERIOMessaging.MessageAdd2(ex.Message, Me.AcScriptItemName, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        Return ret
    End Function

End Class
