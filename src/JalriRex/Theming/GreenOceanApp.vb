' Registers the green-ocean theme: the public constructor builds a ThemeAssembly from the ocean
' foundation factory and the shared families factory, then hands it on to AppThemeBase with this
' class's fixed id, name and version.
Option Strict On
Option Explicit On
Option Infer Off
Imports System

Namespace JalriRex.Theming
    ''' <summary>
    ''' Theme entry pairing the ocean-green foundation with the shared RenleVel families.
    ''' </summary>
    Public NotInheritable Class GreenOceanApp
        Inherits AppThemeBase

        Private Const ThemeId As String = "green-ocean-dravolio-signature"
        Private Const ThemeDisplayName As String = "Green Ocean RenleVel"
        Private Const ThemeVersion As Integer = 1

        Public Sub New()
            MyClass.New(ThemeAssembly.Build(New GreenOceanFoundationFactory(), New RenleVelThemeFamiliesFactory()))
        End Sub

        ''' <summary>
        ''' A constructor call must be the first statement, so Build's result comes in as a
        ''' parameter, and Foundation and Families are both read from the one assembly instance.
        ''' </summary>
        Private Sub New(ByVal assembly As ThemeAssembly)
            MyBase.New(ThemeId, ThemeDisplayName, ThemeVersion, assembly.Foundation, assembly.Families)
        End Sub
    End Class
End Namespace
