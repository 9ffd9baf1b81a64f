Imports Autodesk.AutoCAD.ApplicationServices
Imports TORTERIO.TORTERIOTools

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes a small DXF, opens it as the active document and runs checks on it.
''' </summary>
Friend Module TestDrawing

    ''' <summary>
    ''' Each entity as "TYPE|code=value|...", e.g. "TEXT|5=1E|8=0|1=Raum".
    ''' </summary>
    Public Function OpenDxf(ParamArray entities As String()) As Document
        Dim lines As New List(Of String) From {"0", "SECTION", "2", "ENTITIES"}
        For Each ent As String In entities
            Dim parts As String() = ent.Split("|"c)
            lines.AddRange({"0", parts(0)})
            For Each pair As String In parts.Skip(1)
                lines.AddRange({pair.Substring(0, pair.IndexOf("=")), pair.Substring(pair.IndexOf("=") + 1)})
            Next
        Next
        lines.AddRange({"0", "ENDSEC", "0", "EOF"})
        Dim dir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
        IO.Directory.CreateDirectory(dir)
        Dim file As String = IO.Path.Combine(dir, "plan.dxf")
        IO.File.WriteAllLines(file, lines)
        Threading.Thread.CurrentThread.CurrentUICulture = New Globalization.CultureInfo("en-US")
        WriteDoc.pEntries.Clear()
        TORTERIOMessaging.Messages.Clear()
        Return Core.Application.DocumentManager.Open(file, True)
    End Function

    ''' <summary>
    ''' Runs the check on the active document and returns the entry it wrote.
    ''' </summary>
    Public Function Run(check As CBoxBase) As WriteDoc.Entry
        check.executeFunction(Core.Application.DocumentManager.MdiActiveDocument)
        Return WriteDoc.pEntries.Last
    End Function

    Public Function Cell(entry As WriteDoc.Entry, row As Integer, column As String) As String
        Return entry.Data.Tables(0).Rows(row)(column).ToString
    End Function

End Module
