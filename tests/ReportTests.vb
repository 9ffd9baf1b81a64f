Imports System.Drawing.Design
Imports DocumentFormat.OpenXml.Packaging
Imports TORTERIO.TORTERIOTools
Imports Xunit

''' <summary>
''' The report check with its template, the property grid's editors and the UI language.
''' </summary>
Public Class ReportTests

    ''' <summary>
    ''' The template is looked for one folder above the test assembly's base directory.
    ''' </summary>
    Private Shared ReadOnly pTemplate As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "OENorm_Vorlage.docx"))

    <Fact>
    Public Sub CreateReport_WritesTheCollectedEntriesBesideTheDrawing()
        Dim doc = OpenDxf("LINE|5=A|8=0|10=0|20=0|11=5|21=5")
        ' With no LayerName set, the check counts layer 0, where line A lies. Its coordinates give
        ' the drawing an extent for the picture.
        Run(New AcScriptObjects_ElementsOnLayer)
        ' Nothing here is empty, so this entry carries the English "No elements found." line,
        ' because OpenDxf sets the UI culture to en-US.
        Run(New AcScriptObjects_EmptyTexts)
        Call New AcScriptObjects_CreateReport With {.TemplateFileName = pTemplate}.executeFunction(doc)

        ' With no ReportFileName, the report is written beside the drawing, under its name with a
        ' .docx extension.
        Dim report As String = IO.Path.ChangeExtension(doc.Name, ".docx")
        Using word As WordprocessingDocument = WordprocessingDocument.Open(report, False)
            Dim body = word.MainDocumentPart.Document.Body
            Assert.Equal({"Layerelemente", "Elemente auf Layer ?", "Layer", "Anzahl", "0", "1", "Handle: A", "Leere Texte", "Leere Texte", "No elements found."},
                         body.Descendants(Of DocumentFormat.OpenXml.Wordprocessing.Text).Select(Function(t) t.Text))
            ' Exactly one image part is expected, because only the layer entry found something to
            ' picture.
            Assert.Single(word.MainDocumentPart.ImageParts)
            Assert.Contains("Zeichnungsprüfung", word.MainDocumentPart.HeaderParts.Single.Header.InnerText)
            ' The section properties stay last, so header and footer still apply.
            Assert.IsType(Of DocumentFormat.OpenXml.Wordprocessing.SectionProperties)(body.LastChild)
        End Using
        ' Once the report has been written, the collected entries are cleared.
        Assert.Empty(WriteDoc.pEntries)
    End Sub

    <Theory>
    <InlineData("template missing", "Template Filename not valid")>
    <InlineData("folder missing", "Directory for Report Filename does not exist")>
    <InlineData("report name is a folder", "Report not written")>
    Public Sub CreateReport_RefusesAndWritesNothing(fault As String, message As String)
        Dim doc = OpenDxf("LINE|5=A|8=0")
        Dim dir As String = IO.Path.GetDirectoryName(doc.Name)
        ' Each case works on a copy of the template in the drawing's own temp folder, so deleting
        ' it leaves the shared template intact.
        Dim template As String = IO.Path.Combine(dir, "vorlage.docx")
        IO.File.Copy(pTemplate, template)
        Dim check As New AcScriptObjects_CreateReport With {.TemplateFileName = template, .ReportFileName = IO.Path.Combine(dir, "bericht.docx")}
        Select Case fault
            Case "template missing"
                IO.File.Delete(template)
            Case "folder missing"
                check.ReportFileName = IO.Path.Combine(dir, "fehlt", "bericht.docx")
            Case "report name is a folder"
                ' A folder placed at the report path makes the write itself fail after the earlier
                ' checks have passed.
                IO.Directory.CreateDirectory(check.ReportFileName)
        End Select
        ' One entry is recorded so that every refusal happens with content available to write.
        Run(New AcScriptObjects_ElementsOnLayer)
        Assert.False(check.executeFunction(doc))
        Assert.StartsWith(message, TORTERIOMessaging.Messages.Single)
        ' The "*docx*" pattern also catches partially named leftovers. Only the copied template
        ' may remain.
        Assert.Empty(IO.Directory.GetFiles(dir, "*docx*", IO.SearchOption.AllDirectories).Where(Function(f) f <> template))
        ' After a refusal, the collected entries are kept.
        Assert.Single(WriteDoc.pEntries)
    End Sub

    <Fact>
    Public Sub PropertyGrid_OffersTheDocxFileDialogs()
        ' The editors come from the Editor attributes that TypeDescriptor reads off the two
        ' file-name properties.
        Dim props = ComponentModel.TypeDescriptor.GetProperties(New AcScriptObjects_CreateReport)
        Dim create = props("ReportFileName").GetEditor(GetType(UITypeEditor))
        Dim open = props("TemplateFileName").GetEditor(GetType(UITypeEditor))
        Assert.IsType(Of CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DOCX_CREATE)(create)
        Assert.IsType(Of CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DOCX_OPEN)(open)
        ' A Modal edit style makes the property grid show a button that opens the file dialog.
        Assert.Equal(UITypeEditorEditStyle.Modal, create.GetEditStyle())
    End Sub

    <Fact>
    Public Sub Language_GermanOnlyForAGermanUi()
        ' The thread's UI culture is restored in Finally, so later tests on the same thread see
        ' their own culture.
        Dim ui = Threading.Thread.CurrentThread.CurrentUICulture
        Try
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("de-AT")
            Assert.Equal("Bericht erstellen/ausgeben (aus vorhergehenden Tests)", New AcScriptObjects_CreateReport().AcScriptItemName_DISPLAY)
            Assert.Equal("Zeichnungsstruktur", New AcScriptObjects_DimensionOverwrite().AcScriptItemGroupName)
            ' de-AT already counts as German, while any other culture, here French, falls back to
            ' the English names.
            Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("fr-FR")
            Assert.Equal("Report build/save (from previous tests)", New AcScriptObjects_CreateReport().AcScriptItemName_DISPLAY)
            Assert.Equal("Drawing structure", New AcScriptObjects_DimensionOverwrite().AcScriptItemGroupName)
        Finally
            Threading.Thread.CurrentThread.CurrentUICulture = ui
        End Try
    End Sub

End Class
