Option Explicit On
Option Strict On

Namespace JalriRex.TextInput
    Friend NotInheritable Class DRAVOLIOTextMultilineOptions
        Public Property AcceptsReturn As Boolean = True
        Public Property AcceptsTab As Boolean = False
        Public Property WordWrap As Boolean = True
        Public Property NormalizeLineEndings As Boolean = True
        ''' <summary>
        ''' TabSize is not checked when it is set, so any Integer can be stored here. Only Normalize
        ''' brings it into 1..16, so code that relies on that range should call Normalize first.
        ''' </summary>
        Public Property TabSize As Integer = 4

        ''' <summary>
        ''' Copies all five properties into a new instance. Since each one is a Boolean or an
        ''' Integer value, changing the copy later never changes this object.
        ''' </summary>
        Public Function Clone() As DRAVOLIOTextMultilineOptions
            Return New DRAVOLIOTextMultilineOptions() With {
                .AcceptsReturn = Me.AcceptsReturn,
                .AcceptsTab = Me.AcceptsTab,
                .WordWrap = Me.WordWrap,
                .NormalizeLineEndings = Me.NormalizeLineEndings,
                .TabSize = Me.TabSize
            }
        End Function

        ''' <summary>
        ''' Clamps TabSize into 1..16, so 0 becomes 1 and 32 becomes 16. The other options are left
        ''' as set.
        ''' </summary>
        Public Sub Normalize()
            If TabSize < 1 Then TabSize = 1
            If TabSize > 16 Then TabSize = 16
        End Sub
    End Class
End Namespace
