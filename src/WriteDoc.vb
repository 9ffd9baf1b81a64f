Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports PIC = DocumentFormat.OpenXml.Drawing.Pictures

''' <summary>
''' Collects the results of the checks in memory and writes them into a DOCX report made from a
''' template.
''' </summary>
Public Class WriteDoc

    ''' <summary>
    ''' One check's result: its tables, whether anything was found, one picture and the handle
    ''' of the element shown.
    ''' </summary>
    Friend Class Entry
        ''' <summary>
        ''' Every table in it becomes one report table, but only when WriteComplete is True.
        ''' </summary>
        Public Check As CBoxBase
        Public Data As DataSet
        Public WriteComplete As Boolean
        ''' <summary>
        ''' Held by reference until CreateReport runs, so the caller must not dispose the bitmap
        ''' before then.
        ''' </summary>
        Public Picture As System.Drawing.Bitmap
        Public Handle As String
    End Class

    ''' <summary>
    ''' Shared by every check for the whole process. Entries pile up in call order, which is the
    ''' order they take in the report, until CreateReport clears them.
    ''' </summary>
    Friend Shared ReadOnly pEntries As New List(Of Entry)

    Public Shared Sub WriteElement(check As CBoxBase, data As DataSet, writeComplete As Boolean, picture As System.Drawing.Bitmap, handle As String)
        pEntries.Add(New Entry With {.Check = check, .Data = data, .WriteComplete = writeComplete, .Picture = picture, .Handle = handle})
    End Sub

    ''' <summary>
    ''' Copies the template to the report file and appends every collected entry before the
    ''' last section properties, so the template's header and footer stay. The entries are
    ''' cleared afterwards.
    ''' </summary>
    Public Shared Sub CreateReport(template As String, report As String)
        ' Same rule as LanguageCodeAsInt. It only picks the language of the sentence written for
        ' checks that found nothing.
        Dim german As Boolean = CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE")
        ' An existing report file is overwritten. If the copy or anything below throws, pEntries
        ' is not cleared and the entries stay for the next call.
        My.Computer.FileSystem.CopyFile(template, report, True)
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(report, True)
            Dim mainPart As MainDocumentPart = doc.MainDocumentPart
            Dim body As Body = mainPart.Document.Body
            ' The body-level section properties must stay the last child of the body, so new
            ' content goes just before them. A template without them gets the content appended
            ' instead.
            Dim sectPr As SectionProperties = body.Elements(Of SectionProperties)().LastOrDefault
            Dim content As New List(Of OpenXmlElement)
            ' Incremented before use, so pictures are numbered 1, 2, 3 in report order. The number
            ' names each picture and serves as its drawing id.
            Dim pictureNo As UInteger = 0
            For Each e As Entry In pEntries
                content.Add(TextParagraph(e.Check.AcScriptItemName_DISPLAY, True))
                content.Add(TextParagraph(e.Check.AcScriptItemDescription, False))
                If e.WriteComplete Then
                    For Each dt As DataTable In e.Data.Tables
                        content.Add(TableOf(dt))
                        ' The empty paragraph keeps the next table from joining this one, as Word
                        ' merges tables that touch.
                        content.Add(New Paragraph())
                    Next
                    If e.Picture IsNot Nothing Then
                        pictureNo += 1UI
                        content.Add(New Paragraph(New Run(PictureOf(mainPart, e.Picture, pictureNo))))
                    End If
                    If e.Handle IsNot Nothing Then
                        content.Add(TextParagraph("Handle: " & e.Handle, False))
                    End If
                Else
                    content.Add(TextParagraph(If(german, "Keine Elemente gefunden.", "No elements found."), False))
                End If
            Next
            ' Each element goes directly before sectPr, which keeps their order: A then B gives A,
            ' B, sectPr.
            For Each el As OpenXmlElement In content
                If sectPr IsNot Nothing Then
                    body.InsertBefore(el, sectPr)
                Else
                    body.Append(el)
                End If
            Next
            mainPart.Document.Save()
        End Using
        pEntries.Clear()
    End Sub

    Private Shared Function TextParagraph(text As String, heading As Boolean) As Paragraph
        ' Preserve keeps leading and trailing spaces of the text, which Word would otherwise drop.
        Dim run As New Run(New Text(text) With {.Space = SpaceProcessingModeValues.Preserve})
        If heading Then
            ' RunProperties must be the run's first child, hence PrependChild. FontSize is in
            ' half-points, so 28 is 14 pt.
            run.PrependChild(New RunProperties(New Bold(), New FontSize() With {.Val = "28"}))
        End If
        Return New Paragraph(run)
    End Function

    ''' <summary>
    ''' A bordered table: the column names as header row, then one row per data row.
    ''' </summary>
    Private Shared Function TableOf(dt As DataTable) As Table
        Dim borders As New TableBorders(New TopBorder(), New LeftBorder(), New BottomBorder(), New RightBorder(), New InsideHorizontalBorder(), New InsideVerticalBorder())
        For Each b As BorderType In borders.Elements(Of BorderType)()
            b.Val = BorderValues.Single
            ' Border size is in eighths of a point, so 4 gives a half-point single line on every
            ' edge and between all cells.
            b.Size = 4UI
        Next
        Dim tbl As New Table(New TableProperties(borders), New TableGrid(dt.Columns.Cast(Of DataColumn).Select(Function(c) New GridColumn())))
        Dim header As New TableRow()
        For Each col As DataColumn In dt.Columns
            header.Append(New TableCell(TextParagraph(col.ColumnName, True)))
        Next
        tbl.Append(header)
        For Each dr As DataRow In dt.Rows
            Dim row As New TableRow()
            For Each col As DataColumn In dt.Columns
                ' DBNull values print as an empty cell.
                row.Append(New TableCell(TextParagraph(dr(col).ToString, False)))
            Next
            tbl.Append(row)
        Next
        Return tbl
    End Function

    ''' <summary>
    ''' The picture as PNG image part, shown inline 6 inches wide.
    ''' </summary>
    Private Shared Function PictureOf(mainPart As MainDocumentPart, picture As System.Drawing.Bitmap, pictureNo As UInteger) As Drawing
        Dim imagePart As ImagePart = mainPart.AddImagePart(ImagePartType.Png)
        Using ms As New IO.MemoryStream()
            picture.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ' Rewinds the stream, which Save left at its end, because FeedData copies from the
            ' current position.
            ms.Position = 0
            imagePart.FeedData(ms)
        End Using
        Dim cx As Long = 5486400
        ' 5486400 EMU is 6 inches at 914400 per inch. The height keeps the aspect ratio using
        ' integer division: 800 x 600 gives 5486400 * 600 \ 800 = 4114800, which is 4.5 inches.
        Dim cy As Long = cx * picture.Height \ picture.Width
        ' Embed is the relationship id of the image part added above, which ties the picture to
        ' the PNG bytes. The transform extents equal the inline extent.
        Dim pic As New PIC.Picture(
            New PIC.NonVisualPictureProperties(New PIC.NonVisualDrawingProperties() With {.Id = 0UI, .Name = "Screenshot" & pictureNo & ".png"}, New PIC.NonVisualPictureDrawingProperties()),
            New PIC.BlipFill(New A.Blip() With {.Embed = mainPart.GetIdOfPart(imagePart)}, New A.Stretch(New A.FillRectangle())),
            New PIC.ShapeProperties(New A.Transform2D(New A.Offset() With {.X = 0L, .Y = 0L}, New A.Extents() With {.Cx = cx, .Cy = cy}),
                                    New A.PresetGeometry(New A.AdjustValueList()) With {.Preset = A.ShapeTypeValues.Rectangle}))
        ' The GraphicData Uri marks its content as a DrawingML picture, so Word reads the pic
        ' element.
        Return New Drawing(New DW.Inline(
            New DW.Extent() With {.Cx = cx, .Cy = cy},
            New DW.DocProperties() With {.Id = pictureNo, .Name = "Screenshot " & pictureNo},
            New A.Graphic(New A.GraphicData(pic) With {.Uri = "http://schemas.openxmlformats.org/drawingml/2006/picture"})))
    End Function

End Class
