' Holds one immutable catalog entry for a command. The constructor normalizes the ID through
' DRAVOLIOCommandRegistry.NormalizeCommandId and turns null text fields into empty strings, so
' every property can be read without null checks. ReadyForBinding combines the stored values into
' a single readiness flag.
Imports System

Namespace ZenleNor.CommandActions
    ''' <summary>
    ''' Einheitlicher, read-only Katalogeintrag für eine Command-ID inklusive Ausführungs-/Sichtbarkeitsstatus
    ''' und der sichtbaren Text-/Tooltip-/Shortcut-Projektion.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandCatalogEntry
        Friend Sub New(commandId As String, text As String, category As String, description As String, shortcutText As String, hasExecuteHandler As Boolean, hasCanExecuteHandler As Boolean)
            _CommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            _Text = If(text, String.Empty)
            _Category = If(category, String.Empty)
            _Description = If(description, String.Empty)
            _ShortcutText = If(shortcutText, String.Empty)
            _HasExecuteHandler = hasExecuteHandler
            _HasCanExecuteHandler = hasCanExecuteHandler
        End Sub

        Friend ReadOnly Property CommandId As String

        Friend ReadOnly Property Text As String

        Friend ReadOnly Property Category As String

        Friend ReadOnly Property Description As String

        Friend ReadOnly Property ShortcutText As String

        Friend ReadOnly Property HasExecuteHandler As Boolean

        Friend ReadOnly Property HasCanExecuteHandler As Boolean

        Friend ReadOnly Property ReadyForBinding As Boolean
            Get
                ' Requires a non-empty normalized ID, non-empty text and an execute handler.
                ' HasCanExecuteHandler plays no part, so an entry without a can-execute handler
                ' can still be ready.
                Return CommandId.Length > 0 AndAlso Me.Text.Length > 0 AndAlso HasExecuteHandler
            End Get
        End Property
    End Class
End Namespace
