Imports System.Drawing.Design
Imports System.Windows.Forms

Namespace CBoxToolsCAD
    Public Class CBoxConstants
        ''' <summary>
        ''' Group name per language, indexed by CBoxBase.LanguageCodeAsInt.
        ''' </summary>
        Public Shared ReadOnly CBoxGroupName_DWGSTRUCTURE As String() = {"Drawing structure", "Zeichnungsstruktur"}
    End Class
End Namespace

Namespace CBoxToolsCAD.CBoxTypeConverters
    ''' <summary>
    ''' Property grid editor that picks a DOCX file in a modal dialog; cancel keeps the old value.
    ''' </summary>
    Public MustInherit Class FileSelectTypeEditor_DOCX
        Inherits UITypeEditor

        Protected MustOverride Function CreateDialog() As FileDialog

        Public Overrides Function GetEditStyle(context As System.ComponentModel.ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(context As System.ComponentModel.ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
            Using dlg As FileDialog = CreateDialog()
                dlg.Filter = "Word (*.docx)|*.docx"
                dlg.FileName = CStr(value)
                If dlg.ShowDialog() = DialogResult.OK Then
                    Return dlg.FileName
                End If
            End Using
            Return value
        End Function
    End Class

    ''' <summary>
    ''' The DOCX file to write.
    ''' </summary>
    Public Class FileSelectTypeEditor_DOCX_CREATE
        Inherits FileSelectTypeEditor_DOCX

        Protected Overrides Function CreateDialog() As FileDialog
            Return New SaveFileDialog
        End Function
    End Class

    ''' <summary>
    ''' An existing DOCX file.
    ''' </summary>
    Public Class FileSelectTypeEditor_DOCX_OPEN
        Inherits FileSelectTypeEditor_DOCX

        Protected Overrides Function CreateDialog() As FileDialog
            Return New OpenFileDialog
        End Function
    End Class
End Namespace
