Imports System.Reflection

''' <summary>
''' Base of every CBox function: the names, descriptions, dates and licence data that the framework
''' shows, the user's language, the module licence check, and the work itself in executeFunction.
''' </summary>
<Serializable()> Public MustInherit Class CBoxBase

    Public MustOverride ReadOnly Property AcScriptItemName As String
    Public MustOverride ReadOnly Property AcScriptItemDescription As String
    Public MustOverride ReadOnly Property AcScriptItemGroupName As String
    Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
    Public MustOverride ReadOnly Property AcScriptItemName_DISPLAY As String
    Public MustOverride Function AcScriptItemDescriptionsLong() As String
    ''' <summary>Companies the function is offered to (wildcards, ',' separated).</summary>
    Public MustOverride ReadOnly Property ModuleLimitedToCompanies As String
    Public MustOverride ReadOnly Property DateFunctionIntroduction As String
    Public MustOverride ReadOnly Property DateFunctionLastUpdate As String
    ''' <summary>Licence module and its id, as the licence server knows them.</summary>
    Public MustOverride ReadOnly Property TORTERIORegAppName As String
    Public MustOverride ReadOnly Property TORTERIORegAppID As String
    ''' <summary>The edition of the host that the function needs and that is missing; empty when nothing is missing.</summary>
    Public Overridable ReadOnly Property missingBaseSoftwareName As String
        Get
            Return ""
        End Get
    End Property

    Public MustOverride Function initAssembly(Path As String) As Boolean
    Public MustOverride Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

    ''' <summary>The user interface language as two upper-case letters, e.g. "DE" or "EN".</summary>
    Public Shared ReadOnly Property LanguageCodeShort As String
        Get
            Return Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName.ToUpper
        End Get
    End Property
    ''' <summary>Index of the language in the per-language constants: 0 German, 1 any other (English).</summary>
    Public Shared ReadOnly Property LanguageCodeAsInt As Integer
        Get
            Return If(LanguageCodeShort.StartsWith("DE"), 0, 1)
        End Get
    End Property

    ''' <summary>
    ''' The module licence check: asks the licence server whether this module (TORTERIORegAppName,
    ''' TORTERIORegAppID) is activated for the assembly. A failing request counts as not activated.
    ''' </summary>
    Public Function IsActivated(Asmbly As Assembly) As Boolean
        Dim tActivated As Boolean = False
        Try
            tActivated = TORTERIO.TORTERIOLicensing.TORTERIOLicenseServer.IsModuleActivated(TORTERIORegAppName, TORTERIORegAppID, Asmbly.GetName.Name)
        Catch ex As Exception
            If LanguageCodeShort.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Lizenzprüfung fehlgeschlagen.", ex)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Licence check failed.", ex)
            End If
        End Try
        Return tActivated
    End Function

End Class
