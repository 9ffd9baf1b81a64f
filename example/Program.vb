' Stand-in for the host program that loads the checks (the maker's, not served). It does its
' part and no more: opens a DXF through the AutoCAD stand-in as the active document, creates
' every check (the report last), lists them, sets Class.Property=Value arguments through
' TypeDescriptor as the property grid does, with --edit shows the checks in a PropertyGrid,
' runs every check and prints the posted messages.
'   example drawing.dxf [Class.Property=Value ...] [--edit]
Imports System.ComponentModel
Imports System.Windows.Forms
Imports TORTERIO.CBox

Module Program

    Sub Main(args As String())
        Console.OutputEncoding = New Text.UTF8Encoding(False)
        Dim doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(IO.Path.GetFullPath(args(0)), True)
        Dim plugIn As Reflection.Assembly = GetType(CBoxBase).Assembly
        Dim checks As List(Of CBoxBase) = plugIn.GetTypes().
            Where(Function(t) t.IsSubclassOf(GetType(CBoxBase)) AndAlso Not t.IsAbstract).
            OrderBy(Function(t) t Is GetType(AcScriptObjects_CreateReport)).ThenBy(Function(t) t.Name).
            Select(Function(t) CType(Activator.CreateInstance(t), CBoxBase)).ToList

        For Each check As CBoxBase In checks
            Console.WriteLine(check.AcScriptItemGroupName & " | " & check.AcScriptItemName_DISPLAY & " | " & check.AcScriptItemDescription)
            check.initAssembly(IO.Path.GetDirectoryName(plugIn.Location))
        Next

        For Each arg As String In args.Skip(1).Where(Function(a) a.Contains("="))
            Dim target As String = arg.Substring(0, arg.IndexOf("="))
            Dim className As String = target.Substring(0, target.LastIndexOf("."))
            Dim check As CBoxBase = checks.First(Function(c) c.GetType.Name = className OrElse c.GetType.Name = "AcScriptObjects_" & className)
            Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(check)(target.Substring(target.LastIndexOf(".") + 1))
            prop.SetValue(check, prop.Converter.ConvertFromInvariantString(arg.Substring(arg.IndexOf("=") + 1)))
        Next

        If args.Contains("--edit") Then
            ShowChecks(checks)
        End If

        For Each check As CBoxBase In checks
            Console.WriteLine("-> " & check.AcScriptItemName_DISPLAY)
            check.executeFunction(doc)
        Next
        For Each message As String In TORTERIO.TORTERIOTools.TORTERIOMessaging.Messages
            Console.WriteLine(message)
        Next
    End Sub

    ''' <summary>
    ''' The list of checks beside a PropertyGrid for the selected one; closing the window runs them.
    ''' </summary>
    Private Sub ShowChecks(checks As List(Of CBoxBase))
        Dim list As New ListBox With {.Dock = DockStyle.Left, .Width = 320, .DisplayMember = "AcScriptItemName_DISPLAY"}
        Dim grid As New PropertyGrid With {.Dock = DockStyle.Fill}
        list.Items.AddRange(checks.ToArray)
        AddHandler list.SelectedIndexChanged, Sub() grid.SelectedObject = list.SelectedItem
        list.SelectedIndex = 0
        Using form As New Form With {.Text = "Checks", .Width = 900, .Height = 500}
            form.Controls.Add(grid)
            form.Controls.Add(list)
            Application.Run(form)
        End Using
    End Sub

End Module
