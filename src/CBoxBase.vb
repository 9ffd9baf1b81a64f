''' <summary>
''' Base of every check: the host lists it by group, name and description, lets the user set its
''' Function-Details in a property grid and runs executeFunction on the active drawing.
''' </summary>
<Serializable()>
Public MustInherit Class CBoxBase

    Public MustOverride ReadOnly Property AcScriptItemName As String
    Public MustOverride ReadOnly Property AcScriptItemDescription As String
    Public MustOverride ReadOnly Property AcScriptItemGroupName As String
    Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean

    Public Overridable ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            Return AcScriptItemName
        End Get
    End Property

    Public Overridable Function AcScriptItemDescriptionsLong() As String
        Return AcScriptItemDescription
    End Function

    Public MustOverride Function initAssembly(Path As String) As Boolean

    ''' <summary>
    ''' A check that does not override this does nothing and returns False.
    ''' </summary>
    Public Overridable Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Two-letter code of the current UI language, e.g. "de".
    ''' </summary>
    Public Shared ReadOnly Property LanguageCodeShort As String
        Get
            Return Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
        End Get
    End Property

    ''' <summary>
    ''' Index into the per-language constants of CBoxConstants: 0 English, 1 German.
    ''' </summary>
    Public Shared ReadOnly Property LanguageCodeAsInt As Integer
        Get
            Return If(LanguageCodeShort.ToUpper.StartsWith("DE"), 1, 0)
        End Get
    End Property

End Class
