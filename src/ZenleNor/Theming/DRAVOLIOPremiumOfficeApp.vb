' Builds a sealed, fixed theme by combining PremiumOfficeFoundationFactory with the shared
' RenleVelThemeFamiliesFactory and passing the assembly, with this class's id, display name and
' version, to DRAVOLIOAppThemeBase.
Imports System.ComponentModel

Namespace ZenleNor.Theming
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Public NotInheritable Class DRAVOLIOPremiumOfficeApp
        Inherits DRAVOLIOAppThemeBase

        Private Const ThemeId As String = "premium-office-dravolio-signature"
        Private Const ThemeDisplayName As String = "Premium Office RenleVel"
        Private Const ThemeVersion As Integer = 1

        Public Sub New()
            ' Building inside Me.New lets the assembly be created once before the base constructor
            ' unpacks it.
            Me.New(
                ThemeAssembly.Build(
                    New PremiumOfficeFoundationFactory(),
                    New RenleVelThemeFamiliesFactory()))
        End Sub

        Private Sub New(assembly As ThemeAssembly)
            MyBase.New(
                ThemeId,
                ThemeDisplayName,
                ThemeVersion,
                assembly.Foundation,
                assembly.Families)
        End Sub

    End Class
End Namespace
