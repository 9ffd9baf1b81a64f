Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports Xunit

''' <summary>
''' One test per check, each through the check's executeFunction on a drawing made for it.
''' </summary>
Public Class ChecksTests

    ''' <summary>
    ''' The DXF is always written as plan.dxf in a fresh random temp folder, so the "Name" cell
    ''' holds just that file name and the "Pfad" cell holds the folder taken from doc.Name.
    ''' </summary>
    <Fact>
    Public Sub DefaultInfo_RecordsTheDrawingFile()
        Dim doc = OpenDxf("LINE|5=1A|8=0")
        Dim entry = Run(New AcScriptObjects_DefaultInfo)
        Assert.True(entry.WriteComplete)
        Assert.Equal("plan.dxf", Cell(entry, 0, "Name"))
        Assert.Equal(IO.Path.GetDirectoryName(doc.Name), Cell(entry, 0, "Pfad"))
    End Sub

    ''' <summary>
    ''' Layer names here are b, X, p, P, P, B and X, and BlockLayer "B" and PolyLayer "P" match them
    ''' regardless of case. That gives 2 polylines (1C and 1D), 1 hatch (only 1E, because 1F sits on
    ''' the block layer), 1 open polyline (1D, whose group 70 is 0) and 1 insert (1A).
    ''' </summary>
    <Fact>
    Public Sub BlockCheck_CountsOnTheTwoLayersIgnoringCase()
        OpenDxf("INSERT|5=1A|8=b", "INSERT|5=1B|8=X", "LWPOLYLINE|5=1C|8=p|70=1", "LWPOLYLINE|5=1D|8=P|70=0", "HATCH|5=1E|8=P", "HATCH|5=1F|8=B", "LWPOLYLINE|5=20|8=X|70=0")
        Dim entry = Run(New AcScriptObjects_BlockCheck With {.BlockLayer = "B", .PolyLayer = "P"})
        Assert.True(entry.WriteComplete)
        ' Rows: polylines, hatches, open polylines, blocks.
        Assert.Equal({"2", "1", "1", "1"}, Enumerable.Range(0, 4).Select(Function(i) Cell(entry, i, "Anzahl")))
    End Sub

    <Fact>
    Public Sub DimensionOverwrite_CountsDimensionsWithText()
        ' Only 21 has no group 1 text, so 2A3 ("2,50") and 23 ("<> m") make the count of 2, and
        ' the entry points at 2A3, which also carries definition points.
        OpenDxf("DIMENSION|5=21|8=0", "DIMENSION|5=2A3|8=0|1=2,50|10=0|20=0|13=4|23=3", "DIMENSION|5=23|8=0|1=<> m")
        Dim entry = Run(New AcScriptObjects_DimensionOverwrite)
        Assert.Equal("2", Cell(entry, 0, "Anzahl"))
        Assert.Equal("2A3", entry.Handle)
        Assert.Equal(New Drawing.Size(800, 600), entry.Picture.Size)
    End Sub

    <Fact>
    Public Sub ElementsOnLayer_CountsModelSpaceEntitiesOfTheLayer()
        ' A (layer WAND) and B (layer Wand) count, because the match ignores case. C is on layer
        ' 0, and D is in paper space (group 67 = 1), so neither counts.
        OpenDxf("LINE|5=A|8=WAND", "TEXT|5=B|8=Wand|1=x", "LINE|5=C|8=0", "LINE|5=D|8=Wand|67=1")
        Dim entry = Run(New AcScriptObjects_ElementsOnLayer With {.LayerName = "Wand"})
        Assert.Equal("2", Cell(entry, 0, "Anzahl"))
        Assert.Equal("A", entry.Handle)

        ' When no layer named Decke exists, the entry is still written, but it is marked
        ' incomplete and carries no picture.
        entry = Run(New AcScriptObjects_ElementsOnLayer With {.LayerName = "Decke"})
        Assert.False(entry.WriteComplete)
        Assert.Null(entry.Picture)
    End Sub

    <Fact>
    Public Sub EmptyTexts_CountsEmptyTextAndMTextButNotSpaces()
        ' B, C and D count: D's MTEXT holds only a height code and empty braces. E holds a single
        ' space and does not count.
        OpenDxf("TEXT|5=A|8=0|1=x", "TEXT|5=B|8=0|1=", "TEXT|5=E|8=0|1= ", "MTEXT|5=C|8=0|1=", "MTEXT|5=D|8=0|1=\H2.5;{}")
        Dim entry = Run(New AcScriptObjects_EmptyTexts)
        Assert.Equal("3", Cell(entry, 0, "Anzahl"))
        Assert.Equal("C", entry.Handle)
    End Sub

    <Fact>
    Public Sub NotByLayer_ListsEveryPropertyAlways()
        ' A sets only a ByLayer linetype. B sets colour 1, and C sets linetype DASHED and
        ' lineweight 50. D's colour 256 and lineweight -1 are the ByLayer values, so each property
        ' has exactly one hit.
        OpenDxf("LINE|5=A|8=0|6=ByLayer", "LINE|5=B|8=0|62=1", "LINE|5=C|8=0|6=DASHED|370=50", "LINE|5=D|8=0|62=256|370=-1")
        Dim entry = Run(New AcScriptObjects_NotByLayer)
        Assert.True(entry.WriteComplete)
        Assert.Equal("B", entry.Handle)
        Assert.Equal({"Farbe=1", "Linientyp=1", "Linienstärke=1"}, entry.Data.Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("Eigenschaft") & "=" & r("Anzahl")))

        ' In a drawing where everything is ByLayer, the entry is marked incomplete, yet it still
        ' lists all three properties.
        OpenDxf("LINE|5=A|8=0")
        entry = Run(New AcScriptObjects_NotByLayer)
        Assert.False(entry.WriteComplete)
        Assert.Equal(3, entry.Data.Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub PaperSpaceElements_CountsPaperSpaceOnly()
        ' Only entities with group 67 = 1 count, which are B and C. The model-space line A does
        ' not.
        OpenDxf("LINE|5=A|8=0", "TEXT|5=B|8=0|67=1|1=x", "LINE|5=C|8=0|67=1")
        Dim entry = Run(New AcScriptObjects_PaperSpaceElements)
        Assert.True(entry.WriteComplete)
        Assert.Equal("2", Cell(entry, 0, "Anzahl"))
        Assert.Equal("B", entry.Handle)
    End Sub

    <Fact>
    Public Sub SearchInText_MatchesIgnoringCaseAndFormatCodes()
        ' B's MTEXT is split over groups 3 and 1, so only the joined string "\H2.5;R\Laum\l"
        ' yields "Raum" once the format codes are dropped. A matches "RAUM" only because case is
        ' ignored.
        OpenDxf("TEXT|5=A|8=0|1=Raum 1.01", "MTEXT|5=B|8=0|3=\H2.5;R\La|1=um\l", "TEXT|5=C|8=0|1=Flur")
        Dim entry = Run(New AcScriptObjects_SearchInText With {.SearchText = "RAUM"})
        Assert.Equal("2", Cell(entry, 0, "Anzahl"))
        Assert.Equal("B", entry.Handle)
        ' Without a search text the check fails, says so and writes no entry.
        Assert.False(New AcScriptObjects_SearchInText().executeFunction(Nothing))
        Assert.StartsWith("Textsuche: ", TORTERIOMessaging.Messages.Single)
        Assert.Single(WriteDoc.pEntries)
    End Sub

    <Fact>
    Public Sub SplineCount_PostsTheCount()
        ' A and B count whatever their layer, and the paper-space spline D is left out. That gives
        ' 2.
        OpenDxf("SPLINE|5=A|8=0", "SPLINE|5=B|8=X", "LINE|5=C|8=0", "SPLINE|5=D|8=0|67=1")
        ' This check posts only a message, so the test reads TORTERIOMessaging.Messages instead of
        ' an entry.
        Call New AcScriptObjects_SplineCount().executeFunction(Nothing)
        Assert.Equal({"Splinesuche: Splines in DWG: 2"}, TORTERIOMessaging.Messages)
    End Sub

    <Fact>
    Public Sub WrongElementOnLayer_DefaultAndInversions()
        OpenDxf("LWPOLYLINE|5=A|8=ARRARAID-G------00--|70=1", "LWPOLYLINE|5=B|8=arrwand1-g-x|70=0", "HATCH|5=C|8=ARRARAID-G------00--",
                "TEXT|5=D|8=arrwand1-g-x|1=x", "LINE|5=E|8=ARRAEINF-B-------4--", "LWPOLYLINE|5=F|8=KURZ-G|70=0")
        ' By default: what is not a polyline on the layers that fit the filter.
        Dim entry = Run(New AcScriptObjects_WrongElementOnLayer)
        ' The default counts the hatch C and the text D, which sit on the two layers that pass the
        ' filter. E and F lie on layers that do not pass it.
        Assert.Equal("2", Cell(entry, 0, "Anzahl"))
        Assert.Equal("C", entry.Handle)
        ' InvertElementType counts the polylines on the matching layers instead, which are A and
        ' B.
        Assert.Equal("2", Cell(Run(New AcScriptObjects_WrongElementOnLayer With {.InvertElementType = True}), 0, "Anzahl"))
        ' InvertLayer keeps the non-polyline rule on the non-matching layers. That leaves only the
        ' line E, because F is a polyline.
        entry = Run(New AcScriptObjects_WrongElementOnLayer With {.InvertLayer = True})
        Assert.Equal("E", entry.Handle)
        Assert.Equal("1", Cell(entry, 0, "Anzahl"))
        ' PolylineClosed: everything on the layers but the closed polylines.
        Assert.Equal("3", Cell(Run(New AcScriptObjects_WrongElementOnLayer With {.ElementTyp = CheckBase.ElementType.PolylineClosed}), 0, "Anzahl"))
    End Sub

    <Fact>
    Public Sub LayersToList_WildcardsIgnoreCase()
        ' The expected lists keep the drawing's layer order. In "a?c*", ? needs exactly one
        ' character, so AC fails, and the match is anchored at the start, so xabc fails.
        Dim doc = OpenDxf("LINE|8=ABC", "LINE|8=abcdef", "LINE|8=AC", "LINE|8=xabc", "LINE|8=a.c")
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Assert.Equal({"ABC", "abcdef", "a.c"}, CheckBase.LayersToList(tr, doc.Database, "a?c*"))
            ' The dot is literal, so "A.C" matches only a.c and not ABC.
            Assert.Equal({"a.c"}, CheckBase.LayersToList(tr, doc.Database, "A.C"))
        End Using
    End Sub

End Class
