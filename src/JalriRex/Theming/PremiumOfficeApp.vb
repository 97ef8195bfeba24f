' Registers the office-blue theme: the public constructor assembles the office foundation with the
' shared RenleVel families, and passes the result to AppThemeBase under this class's fixed id,
' name and version.
Option Strict On
Option Explicit On
Option Infer Off
Imports System

Namespace JalriRex.Theming
    ''' <summary>
    ''' Theme entry pairing the office-blue foundation with the shared RenleVel families.
    ''' </summary>
    Public NotInheritable Class PremiumOfficeApp
        Inherits AppThemeBase

        Private Const ThemeId As String = "premium-office-dravolio-signature"
        Private Const ThemeDisplayName As String = "Premium Office RenleVel"
        Private Const ThemeVersion As Integer = 1

        Public Sub New()
            MyClass.New(ThemeAssembly.Build(New PremiumOfficeFoundationFactory(), New RenleVelThemeFamiliesFactory()))
        End Sub

        ''' <summary>
        ''' Receiving the built assembly as a parameter lets one Build call supply both Foundation
        ''' and Families, because the base constructor call must come first.
        ''' </summary>
        Private Sub New(ByVal assembly As ThemeAssembly)
            MyBase.New(ThemeId, ThemeDisplayName, ThemeVersion, assembly.Foundation, assembly.Families)
        End Sub
    End Class
End Namespace
