Option Strict On
Option Explicit On
Option Infer Off
Imports System

Namespace JalriRex.Theming
    ''' <summary>
    ''' Registered theme entry: the night-sky foundation with the shared RenleVel families,
    ''' under a fixed id, display name and version.
    ''' </summary>
    Public NotInheritable Class DarkBlueNightSkyApp
        Inherits AppThemeBase

        Private Const ThemeId As String = "dark-blue-night-sky-dravolio-signature"
        Private Const ThemeDisplayName As String = "Dark Blue Night Sky RenleVel"
        Private Const ThemeVersion As Integer = 1

        Public Sub New()
            ' Build runs once, and the private constructor takes both Foundation and Families from
            ' that single result.
            MyClass.New(ThemeAssembly.Build(New DarkBlueNightSkyFoundationFactory(), New RenleVelThemeFamiliesFactory()))
        End Sub

        Private Sub New(ByVal assembly As ThemeAssembly)
            MyBase.New(ThemeId, ThemeDisplayName, ThemeVersion, assembly.Foundation, assembly.Families)
        End Sub
    End Class
End Namespace
