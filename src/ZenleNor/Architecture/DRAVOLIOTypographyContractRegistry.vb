' Maps typography roles to text styles through two Select Case tables. IsSupported reports which
' roles are known, and ResolveTextStyle returns the style for a role or throws
' NotSupportedException. Every role that IsSupported accepts has its own case in ResolveTextStyle,
' so callers that check IsSupported first never reach the throw. Adding a role means extending
' both tables.
Option Strict On
Option Explicit On

Imports ZenleNor.Values.DRAVOLIOTypography

Namespace ZenleNor.Architecture

    Friend NotInheritable Class DRAVOLIOTypographyContractRegistry
        Private Sub New()
        End Sub

        Friend Shared Function IsSupported(role As DRAVOLIOTypographyRole) As Boolean
            Select Case role
                ' None is listed as supported and, in ResolveTextStyle, resolves to Body rather
                ' than to an empty style.
                Case DRAVOLIOTypographyRole.Body,
                     DRAVOLIOTypographyRole.Caption,
                     DRAVOLIOTypographyRole.Button,
                     DRAVOLIOTypographyRole.Menu,
                     DRAVOLIOTypographyRole.Title,
                     DRAVOLIOTypographyRole.Header,
                     DRAVOLIOTypographyRole.Code,
                     DRAVOLIOTypographyRole.None
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Friend Shared Function ResolveTextStyle(role As DRAVOLIOTypographyRole) As Values.DRAVOLIOTypography.DRAVOLIOTextStyle
            ' Several roles share a style: Menu, Code and None all return Body, Caption returns
            ' Small and Header returns TopBarTitle. As a result, two different roles can render
            ' identically.
            Select Case role
                Case DRAVOLIOTypographyRole.Body
                    Return Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body
                Case DRAVOLIOTypographyRole.Caption
                    Return Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small
                Case DRAVOLIOTypographyRole.Button
                    Return Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Button
                Case DRAVOLIOTypographyRole.Menu
                    Return Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body
                Case DRAVOLIOTypographyRole.Title
                    Return Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Title
                Case DRAVOLIOTypographyRole.Header
                    Return Values.DRAVOLIOTypography.DRAVOLIOTextStyle.TopBarTitle
                Case DRAVOLIOTypographyRole.Code
                    Return Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body
                Case DRAVOLIOTypographyRole.None
                    Return Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Body
                Case Else
                    Throw New NotSupportedException("Unsupported typography role: " & role.ToString())
            End Select
        End Function
    End Class

End Namespace
