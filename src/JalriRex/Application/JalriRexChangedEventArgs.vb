' Event data for a theme change, carrying the theme before and after the change as read-only
' values.
Option Strict On
Option Explicit On
Option Infer Off

Imports JalriRex.Theming

Namespace JalriRex.Application
    Public NotInheritable Class JalriRexChangedEventArgs
        Inherits EventArgs

        Private _OldTheme As IAppTheme
        Private _NewTheme As IAppTheme

        ''' <summary>
        ''' Neither argument is checked, so either theme may be Nothing.
        ''' </summary>
        Public Sub New(ByVal oldTheme As IAppTheme, ByVal newTheme As IAppTheme)
            _OldTheme = oldTheme
            _NewTheme = newTheme
        End Sub

        Public ReadOnly Property OldTheme As IAppTheme
            Get
                Return _OldTheme
            End Get
        End Property

        Public ReadOnly Property NewTheme As IAppTheme
            Get
                Return _NewTheme
            End Get
        End Property

    End Class
End Namespace
