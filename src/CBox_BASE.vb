Imports System.Globalization
Imports System.Reflection

''' <summary>
''' Holds the base class of the script items, so that it is reached as CBoxBase,
''' CBox_BASE.CBoxBase and TORTERIO.CBox.CBoxBase.
''' </summary>
Public Module CBox_BASE

    ''' <summary>
    ''' A script item of the CBox palette: its palette data, its settings as public properties,
    ''' and its work on the active drawing in executeFunction.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class CBoxBase
        Public MustOverride ReadOnly Property AcScriptItemName() As String
        Public MustOverride ReadOnly Property AcScriptItemDescription() As String
        Public MustOverride ReadOnly Property AcScriptItemGroupName() As String
        Public MustOverride ReadOnly Property AcScriptItemEnabled() As Boolean
        Public MustOverride ReadOnly Property AcScriptItemName_DISPLAY() As String
        Public MustOverride Function AcScriptItemDescriptionsLong() As String
        ''' <summary>Company-name patterns the item is meant for.</summary>
        Public MustOverride ReadOnly Property ModuleLimitedToCompanies() As String
        ''' <summary>"yyyy-MM-dd".</summary>
        Public MustOverride ReadOnly Property DateFunctionIntroduction() As String
        Public MustOverride ReadOnly Property DateFunctionLastUpdate() As String
        Public MustOverride ReadOnly Property TORTERIORegAppName() As String
        Public MustOverride ReadOnly Property TORTERIORegAppID() As String
        ''' <summary>Called with the assembly's path before the item runs.</summary>
        Public MustOverride Function initAssembly(ByVal Path As String) As Boolean
        ''' <summary>Runs the item on the drawing.</summary>
        Public MustOverride Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

        ''' <summary>"DE" when the user interface is German, else "EN".</summary>
        Public Shared ReadOnly Property LanguageCodeShort() As String
            Get
                Return If(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName = "de", "DE", "EN")
            End Get
        End Property

        ''' <summary>The index of LanguageCodeShort in the group-name lists: 0 German, 1 English.</summary>
        Public Shared ReadOnly Property LanguageCodeAsInt() As Integer
            Get
                Return If(LanguageCodeShort = "DE", 0, 1)
            End Get
        End Property

        ''' <summary>Asks the licence server whether this module is activated for the assembly.</summary>
        Public Function IsActivated(ByVal asm As Assembly) As Boolean
            Return LicenceServerStandIn.LicenceServer.IsModuleActivated(TORTERIORegAppName, TORTERIORegAppID, asm.GetName().Name)
        End Function

        Public Function isModuleLicensed() As Boolean
            Return IsActivated(Me.GetType().Assembly)
        End Function

        Public Sub TORTERIOMessageAdd(ByVal Message As String, Optional ByVal ex As System.Exception = Nothing)
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2(Message, ex)
        End Sub
    End Class

End Module
