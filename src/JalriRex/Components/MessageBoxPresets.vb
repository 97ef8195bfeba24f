' Builds the fixed button lists for message boxes, each one a new list of Tal-personality specs
' made through one helper. In every preset the first button is the only default and carries the
' strong intent, Primary or Danger for Delete, and any later buttons are Subtle. All buttons are
' enabled. Each call returns a fresh list, so two dialogs never share one preset instance. The
' builder pairs each preset with a result list in the same button order, so reordering buttons
' here changes which result a click reports. The private constructor leaves only the shared
' factory methods.
Option Strict Off
Option Explicit On

Imports JalriRex.Theming

Namespace JalriRex.Components
''' <summary>
''' Central factory for common message box button layouts.
''' Presets keep universal dialog button style and intent consistent across the suite.
''' </summary>
Friend NotInheritable Class MessageBoxPresets

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The fifth constructor argument is False for every preset, so only the text, intent, default
    ''' flag and enabled flag vary between buttons.
    ''' </summary>
    Private Shared Function MakeTalButton(text As String,
                                           intent As ButtonIntent,
                                           isDefault As Boolean,
                                           isEnabled As Boolean) As DRAVOLIOButtonSpec
        Return New DRAVOLIOButtonSpec(text,
                                 ButtonPersonality.Tal,
                                 intent,
                                 isDefault,
                                 False,
                                 isEnabled)
    End Function

    Public Shared Function OK() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec) From {
            MakeTalButton("OK", ButtonIntent.Primary, True, True)
        }
    End Function

    Public Shared Function OKCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec) From {
            MakeTalButton("OK", ButtonIntent.Primary, True, True),
            MakeTalButton("Cancel", ButtonIntent.Subtle, False, True)
        }
    End Function

    Public Shared Function YesNo() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec) From {
            MakeTalButton("Yes", ButtonIntent.Primary, True, True),
            MakeTalButton("No", ButtonIntent.Subtle, False, True)
        }
    End Function

    ''' <summary>
    ''' The order Yes, No, Cancel matches the builder's result list {Yes, No, Cancel} index for
    ''' index.
    ''' </summary>
    Public Shared Function YesNoCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec) From {
            MakeTalButton("Yes", ButtonIntent.Primary, True, True),
            MakeTalButton("No", ButtonIntent.Subtle, False, True),
            MakeTalButton("Cancel", ButtonIntent.Subtle, False, True)
        }
    End Function

    Public Shared Function RetryCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec) From {
            MakeTalButton("Retry", ButtonIntent.Primary, True, True),
            MakeTalButton("Cancel", ButtonIntent.Subtle, False, True)
        }
    End Function

    ''' <summary>
    ''' Delete uses the Danger intent but reports OK: the builder pairs it with OK, and the resolver
    ''' maps the text DELETE to OK as well.
    ''' </summary>
    Public Shared Function DeleteCancel() As IReadOnlyList(Of DRAVOLIOButtonSpec)
        Return New List(Of DRAVOLIOButtonSpec) From {
            MakeTalButton("Delete", ButtonIntent.Danger, True, True),
            MakeTalButton("Cancel", ButtonIntent.Subtle, False, True)
        }
    End Function

End Class
End Namespace
