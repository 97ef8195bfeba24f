Option Explicit On
Option Strict On

Namespace ZenleNor.Verification
''' <summary>
''' Resolves the brand theme campaign independently from the current application
''' default theme. Capture code should depend on this stable identity, not on the
''' application state that produced the screenshot.
''' </summary>
Friend NotInheritable Class DRAVOLIORenderVerificationThemeResolver

    Friend Const DefaultThemeKey As String = "default"
    Friend Const SignatureThemeKey As String = "RenleVel"
    Friend Const SignatureThemeId As String = "premium-office-dravolio-signature"

    Private Shared ReadOnly KnownThemeKeys As HashSet(Of String) =
        New HashSet(Of String)(
            New String() {
                DefaultThemeKey,
                SignatureThemeKey,
                SignatureThemeId
            },
            StringComparer.OrdinalIgnoreCase)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Blank keys are never known. The three fixed keys count as known even when no theme with that
    ''' id is registered.
    ''' </summary>
    Friend Shared Function IsKnownThemeKey(themeKey As String) As Boolean
        Dim normalized = (If(themeKey, String.Empty)).Trim()
        If normalized.Length = 0 Then Return False
        If KnownThemeKeys.Contains(normalized) Then Return True

        Return Theming.ThemeManager.GetByIdCore(normalized) IsNot Nothing
    End Function


    ''' <summary>
    ''' "default" and "RenleVel" both map to the signature theme id, so a capture never
    ''' follows the application's current default. This never returns Nothing and throws instead.
    ''' </summary>
    Friend Shared Function Resolve(themeKey As String) As Theming.IMASAppTheme
        Dim requestedKey = (If(themeKey, String.Empty)).Trim()
        Dim resolvedKey = If(
            String.Equals(requestedKey, DefaultThemeKey, StringComparison.OrdinalIgnoreCase) OrElse
            String.Equals(requestedKey, SignatureThemeKey, StringComparison.OrdinalIgnoreCase),
            SignatureThemeId,
            requestedKey)

        If Not String.IsNullOrWhiteSpace(resolvedKey) Then
            Dim registeredTheme = Theming.ThemeManager.GetByIdCore(resolvedKey)
            If registeredTheme IsNot Nothing Then Return registeredTheme
        End If

        ' A key outside the matrix and a known key whose theme is missing get different messages,
        ' so configuration errors can be told apart from registration errors.
        If String.IsNullOrWhiteSpace(resolvedKey) OrElse Not IsKnownThemeKey(resolvedKey) Then
            Throw New InvalidOperationException(
                "Render verification theme key '" & requestedKey &
                "' is not part of the deterministic capture matrix.")
        End If

        Throw New InvalidOperationException(
            "Render verification theme '" & resolvedKey &
            "' is not registered in ZenleNor ThemeManager.")
    End Function

End Class
End Namespace
