Namespace ZenleNor.TextInput

''' <summary>
''' Internal behavior settings for the future multiline text pipeline.
''' These options intentionally live in the foundation layer; DRAVOLIOTextInput remains
''' single-line until multiline caret, wrapping, scrolling and safe routes are integrated step by step.
''' </summary>
Friend NotInheritable Class DRAVOLIOTextMultilineOptions

#Region " Properties "

    Friend Property AcceptsReturn As Boolean = True

    Friend Property AcceptsTab As Boolean = False

    Friend Property WordWrap As Boolean = True

    Friend Property NormalizeLineEndings As Boolean = True

    Friend Property TabSize As Integer = 4

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Every property is a value type, so the copy is fully independent of the original.
    ''' </summary>
    Friend Function Clone() As DRAVOLIOTextMultilineOptions
        Return New DRAVOLIOTextMultilineOptions With {
            .AcceptsReturn = AcceptsReturn,
            .AcceptsTab = AcceptsTab,
            .WordWrap = WordWrap,
            .NormalizeLineEndings = NormalizeLineEndings,
            .TabSize = TabSize
        }
    End Function

    ''' <summary>
    ''' Clamps TabSize to 1..16 and leaves the other settings alone. Clone does not call this.
    ''' </summary>
    Friend Sub Normalize()
        If TabSize < 1 Then TabSize = 1
        If TabSize > 16 Then TabSize = 16
    End Sub

#End Region

End Class

End Namespace
