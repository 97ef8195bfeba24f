' Normalizes raw button inputs (null strings, non-finite or negative sizes, undefined enum values)
' to usable defaults. It also answers the enabled and activation gates from plain flags. Every
' function is shared and depends only on its arguments, so callers can run inputs through it
' before building specs or firing clicks.
Imports System
Imports ZenleNor.Theming

Namespace ZenleNor.Components

''' <summary>
''' Konservative Button-Policy für Normalisierung und Activation-Gates.
''' Sie kümmert sich um reine Button-Semantik und erzeugt keine visuelle Logik.
''' </summary>
Friend NotInheritable Class DRAVOLIOButtonActivationPolicy

    ''' <summary>
    ''' Privater Standardkonstruktor der statischen Policy.
    ''' Übernimmt keine Instanzlogik.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeText(ByVal value As String) As String
        Return If(value, String.Empty)
    End Function

    Friend Shared Function NormalizeTooltip(ByVal value As String) As String
        Return If(value, String.Empty)
    End Function

    Friend Shared Function NormalizeExtent(ByVal value As Single) As Single
        ' NaN, either infinity and any negative value collapse to 0, so -3.5 becomes 0 while 12.25
        ' passes through.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If

        Return value
    End Function

    Friend Shared Function NormalizeCoordinate(ByVal value As Single) As Single
        ' Unlike extents, coordinates may be negative; only NaN and the infinities are replaced by
        ' 0.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 0.0F
        End If

        Return value
    End Function

    Friend Shared Function NormalizeIntent(ByVal value As DRAVOLIOButtonIntent) As DRAVOLIOButtonIntent
        ' Enum.IsDefined accepts only named members, so an integer value without a named member
        ' falls back to Default.
        If [Enum].IsDefined(GetType(DRAVOLIOButtonIntent), value) Then
            Return value
        End If

        Return DRAVOLIOButtonIntent.Default
    End Function

    Friend Shared Function NormalizePersonality(ByVal value As DRAVOLIOButtonPersonality) As DRAVOLIOButtonPersonality
        If [Enum].IsDefined(GetType(DRAVOLIOButtonPersonality), value) Then
            Return value
        End If

        Return DRAVOLIOButtonPersonality.DRAVOLIO
    End Function

    Friend Shared Function NormalizeIconPlacement(ByVal value As ZenleNor.Controls.DRAVOLIOButtonIconPlacement) As ZenleNor.Controls.DRAVOLIOButtonIconPlacement
        If [Enum].IsDefined(GetType(ZenleNor.Controls.DRAVOLIOButtonIconPlacement), value) Then
            Return value
        End If
        Return ZenleNor.Controls.DRAVOLIOButtonIconPlacement.Left
    End Function

    Friend Shared Function CanRenderAsEnabled(ByVal isEnabled As Boolean, ByVal isBusy As Boolean, ByVal disableWhileBusy As Boolean) As Boolean
        ' Disabled always wins. Busy only disables rendering when disableWhileBusy is also set, so
        ' a busy button with disableWhileBusy = False still looks enabled.
        If Not isEnabled Then
            Return False
        End If

        If isBusy AndAlso disableWhileBusy Then
            Return False
        End If

        Return True
    End Function

    Friend Shared Function CanActivate(ByVal isEnabled As Boolean, ByVal isVisible As Boolean, ByVal isBusy As Boolean, ByVal disableWhileBusy As Boolean) As Boolean
        ' Visibility is checked first, then the same rules as CanRenderAsEnabled apply.
        If Not isVisible Then
            Return False
        End If

        Return CanRenderAsEnabled(isEnabled, isBusy, disableWhileBusy)
    End Function

    Friend Shared Function EffectiveText(ByVal text As String, ByVal busyText As String, ByVal isBusy As Boolean) As String
        ' busyText replaces the label only while busy and only when it is non-empty; an empty
        ' busyText keeps the normal text.
        If isBusy AndAlso Not String.IsNullOrEmpty(busyText) Then
            Return busyText
        End If

        Return NormalizeText(text)
    End Function

    Friend Shared Function RequiresLayoutInvalidation(ByVal oldText As String, ByVal newText As String) As Boolean
        ' Null and empty count as equal, and the comparison is ordinal and case-sensitive. So "OK"
        ' to "Ok" needs relayout, but Nothing to "" does not.
        Return Not String.Equals(If(oldText, String.Empty), If(newText, String.Empty), StringComparison.Ordinal)
    End Function

End Class

End Namespace
