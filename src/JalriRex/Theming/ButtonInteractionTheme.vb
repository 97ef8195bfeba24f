' Holds an immutable set of SkiaSharp colors for a button's interactive states. Hover, pressed,
' selected and focused each have a fill and ring pair, disabled has one fill, and a parallel
' danger group repeats the four paired states. An instance is filled once by the constructor and
' then only read. ButtonTheme returns one per personality and intent, reaching it through
' ButtonVariantRecipe and ButtonPersonalityTheme.
Option Strict On
Option Explicit On

Imports SkiaSharp

Namespace JalriRex.Theming
    Public NotInheritable Class ButtonInteractionTheme
        Public ReadOnly Property HoverFill As SKColor
        Public ReadOnly Property HoverRing As SKColor

        Public ReadOnly Property PressedFill As SKColor
        Public ReadOnly Property PressedRing As SKColor

        Public ReadOnly Property SelectedFill As SKColor
        Public ReadOnly Property SelectedRing As SKColor

        Public ReadOnly Property FocusedFill As SKColor
        Public ReadOnly Property FocusedRing As SKColor

        ''' <summary>
        ''' Disabled has only a fill, with no ring and no danger counterpart; the danger group below
        ''' covers just hover, pressed, selected and focused.
        ''' </summary>
        Public ReadOnly Property DisabledFill As SKColor

        Public ReadOnly Property DangerHoverFill As SKColor
        Public ReadOnly Property DangerHoverRing As SKColor

        Public ReadOnly Property DangerPressedFill As SKColor
        Public ReadOnly Property DangerPressedRing As SKColor

        Public ReadOnly Property DangerSelectedFill As SKColor
        Public ReadOnly Property DangerSelectedRing As SKColor

        Public ReadOnly Property DangerFocusedFill As SKColor
        Public ReadOnly Property DangerFocusedRing As SKColor

        ''' <summary>
        ''' All seventeen parameters are positional SKColor values, so two swapped arguments still
        ''' compile; callers must keep this order of states, with each fill before its ring.
        ''' </summary>
        Public Sub New(
        hoverFill As SKColor, hoverRing As SKColor,
        pressedFill As SKColor, pressedRing As SKColor,
        selectedFill As SKColor, selectedRing As SKColor,
        focusedFill As SKColor, focusedRing As SKColor,
        disabledFill As SKColor,
        dangerHoverFill As SKColor, dangerHoverRing As SKColor,
        dangerPressedFill As SKColor, dangerPressedRing As SKColor,
        dangerSelectedFill As SKColor, dangerSelectedRing As SKColor,
        dangerFocusedFill As SKColor, dangerFocusedRing As SKColor
    )
            Me.HoverFill = hoverFill
            Me.HoverRing = hoverRing

            Me.PressedFill = pressedFill
            Me.PressedRing = pressedRing

            Me.SelectedFill = selectedFill
            Me.SelectedRing = selectedRing

            Me.FocusedFill = focusedFill
            Me.FocusedRing = focusedRing

            Me.DisabledFill = disabledFill

            Me.DangerHoverFill = dangerHoverFill
            Me.DangerHoverRing = dangerHoverRing

            Me.DangerPressedFill = dangerPressedFill
            Me.DangerPressedRing = dangerPressedRing

            Me.DangerSelectedFill = dangerSelectedFill
            Me.DangerSelectedRing = dangerSelectedRing

            Me.DangerFocusedFill = dangerFocusedFill
            Me.DangerFocusedRing = dangerFocusedRing
        End Sub
    End Class
End Namespace
