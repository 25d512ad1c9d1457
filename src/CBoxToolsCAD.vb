''' <summary>The palette's CAD helpers, constants and property editors.</summary>
Public Module CBoxToolsCAD

    Public Class CBoxConstants
        ''' <summary>Group "CAD, various" by LanguageCodeAsInt (0 German, 1 English).</summary>
        Public Shared ReadOnly CBoxGroupName_CADDIV As New List(Of String) From {"CAD, Diverses", "CAD, various"}
        ''' <summary>Group of the functions driven by user-specific lists, by LanguageCodeAsInt.</summary>
        Public Shared ReadOnly CBoxGroupName_USERSPECLISTGC As New List(Of String) From {"Benutzerspezifische Listen", "User-specific lists"}
        ''' <summary>Characters not allowed in layer and block names.</summary>
        Public Shared ReadOnly DisallowedCharForNAMES As String = "<>/\"":;?*|,=`"
    End Class

End Module
