' Maps typography roles to text styles. IsSupported and ResolveTextStyle list the same eight
' roles. Any role for which IsSupported returns True resolves without throwing, and any other role
' makes ResolveTextStyle throw NotSupportedException.
Imports JalriRex.Values.CommonEnums
Imports JalriRex.Values.Typography

Namespace JalriRex.Architecture

    Friend NotInheritable Class DRAVOLIOTypographyContractRegistry

        Private Sub New()
        End Sub

        Friend Shared Function IsSupported(role As DRAVOLIOTypographyRole) As Boolean
            Select Case role
                ' None counts as supported and resolves to Body like the other roles, rather than
                ' to no style.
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

        ''' <summary>
        ''' Several roles share a style. Body, Menu, Code and None all give TextStyle.Body, Caption
        ''' gives Small, and Header gives TopBarTitle. A new role must be added to both Select
        ''' blocks, or the two functions disagree.
        ''' </summary>
        Friend Shared Function ResolveTextStyle(role As DRAVOLIOTypographyRole) As TextStyle
            Select Case role
                Case DRAVOLIOTypographyRole.Body
                    Return TextStyle.Body
                Case DRAVOLIOTypographyRole.Caption
                    Return TextStyle.Small
                Case DRAVOLIOTypographyRole.Button
                    Return TextStyle.Button
                Case DRAVOLIOTypographyRole.Menu
                    Return TextStyle.Body
                Case DRAVOLIOTypographyRole.Title
                    Return TextStyle.Title
                Case DRAVOLIOTypographyRole.Header
                    Return TextStyle.TopBarTitle
                Case DRAVOLIOTypographyRole.Code
                    Return TextStyle.Body
                Case DRAVOLIOTypographyRole.None
                    Return TextStyle.Body
                Case Else
                    Throw New NotSupportedException("Unsupported typography role: " & role.ToString())
            End Select
        End Function
    End Class

End Namespace
