' Turns raw pointer, focus, keyboard and enable events into new button interaction states without
' touching painting. Every handler copies the incoming DRAVOLIOButtonState structure, edits the
' copy and returns it with ShouldInvalidate set when any field actually changed. The caller must
' store result.State and pass it to the next call, because the value it passed in is never
' altered. Clicks come from only two paths: HandleMouseUp after a press that stayed inside, and
' HandleKeyboardActivate while enabled.
Namespace JalriRex.Components

    ''' <summary>
    ''' Controlador interno de estado/interacción del DRAVOLIOButton.
    ''' Centraliza transiciones de hover/press/focus sin acoplar la lógica a Paint ni al enrutamiento.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOButtonInteractionController
        ''' <summary>
        ''' Enabled is resynced first. A disabled button drops hover and press and ignores the
        ''' pointer position.
        ''' </summary>
        Public Function HandleMouseMove(state As DRAVOLIOButtonState, isEnabled As Boolean, isInside As Boolean) As DRAVOLIOButtonInteractionResult
            Dim s = state
            Dim changed As Boolean = False

            If s.IsEnabled <> isEnabled Then
                s.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                If s.IsHovered Then
                    s.IsHovered = False
                    changed = True
                End If

                If s.IsPressed Then
                    s.IsPressed = False
                    changed = True
                End If

                Return New DRAVOLIOButtonInteractionResult With {
                    .State = s,
                    .ShouldInvalidate = changed
                }
            End If

            If s.IsHovered <> isInside Then
                s.IsHovered = isInside
                changed = True
            End If

            ' Dragging out cancels the press, and moving back in only restores hover. Example:
            ' down inside, move out (press cleared), move in, up inside gives IsClick False
            ' because the press was gone.
            If s.IsPressed AndAlso Not isInside Then
                s.IsPressed = False
                changed = True
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = s,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' A press outside the bounds changes nothing apart from syncing Enabled, so it can never
        ''' lead to a click.
        ''' </summary>
        Public Function HandleMouseDown(state As DRAVOLIOButtonState, isEnabled As Boolean, isInside As Boolean) As DRAVOLIOButtonInteractionResult
            Dim s = state
            Dim changed As Boolean = False

            If s.IsEnabled <> isEnabled Then
                s.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                If s.IsHovered Then
                    s.IsHovered = False
                    changed = True
                End If

                If s.IsPressed Then
                    s.IsPressed = False
                    changed = True
                End If

                Return New DRAVOLIOButtonInteractionResult With {
                    .State = s,
                    .ShouldInvalidate = changed
                }
            End If

            ' Pressing also sets hover, so a down event without a prior move still renders as
            ' hovered and pressed.
            If isInside Then
                If Not s.IsPressed Then
                    s.IsPressed = True
                    changed = True
                End If

                If Not s.IsHovered Then
                    s.IsHovered = True
                    changed = True
                End If
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = s,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' Unlike move and down, disabling on release also clears focus.
        ''' </summary>
        Public Function HandleMouseUp(state As DRAVOLIOButtonState, isEnabled As Boolean, isInside As Boolean) As DRAVOLIOButtonInteractionResult
            Dim s = state
            Dim changed As Boolean = False

            If s.IsEnabled <> isEnabled Then
                s.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                If s.IsPressed Then
                    s.IsPressed = False
                    changed = True
                End If

                If s.IsHovered Then
                    s.IsHovered = False
                    changed = True
                End If

                If s.IsFocused Then
                    s.IsFocused = False
                    changed = True
                End If

                Return New DRAVOLIOButtonInteractionResult With {
                    .State = s,
                    .ShouldInvalidate = changed
                }
            End If

            ' Read from the untouched parameter before the press is cleared on the copy below;
            ' reading s afterwards would always give False and no click would ever fire.
            Dim wasPressed As Boolean = state.IsPressed

            If s.IsPressed Then
                s.IsPressed = False
                changed = True
            End If

            If s.IsHovered <> isInside Then
                s.IsHovered = isInside
                changed = True
            End If

            ' A click needs both a press that survived to release and a release inside the bounds.
            Return New DRAVOLIOButtonInteractionResult With {
                .State = s,
                .ShouldInvalidate = changed,
                .IsClick = wasPressed AndAlso isInside
            }
        End Function

        ''' <summary>
        ''' Sets focus whether or not the button is enabled; ShouldInvalidate is true only on the
        ''' first focus.
        ''' </summary>
        Public Function HandleFocus(state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
            Dim s = state
            Dim changed = Not s.IsFocused

            s.IsFocused = True

            Return New DRAVOLIOButtonInteractionResult With {
                .State = s,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' Hover is kept, since the pointer may still be over the button, but a pending press is
        ''' dropped so a later release cannot click.
        ''' </summary>
        Public Function HandleBlur(state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
            Dim s = state
            Dim changed = s.IsFocused OrElse s.IsPressed

            s.IsFocused = False
            s.IsPressed = False

            Return New DRAVOLIOButtonInteractionResult With {
                .State = s,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' A disabled button only syncs Enabled and returns no click.
        ''' </summary>
        Public Function HandleKeyboardActivate(state As DRAVOLIOButtonState, isEnabled As Boolean) As DRAVOLIOButtonInteractionResult
            Dim s = state
            Dim changed As Boolean = False

            If s.IsEnabled <> isEnabled Then
                s.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                Return New DRAVOLIOButtonInteractionResult With {
                    .State = s,
                    .ShouldInvalidate = changed
                }
            End If

            ' Activation grants focus if missing but never sets IsPressed, so no pressed offset is
            ' drawn for keyboard clicks.
            If Not s.IsFocused Then
                s.IsFocused = True
                changed = True
            End If

            ' Every enabled activation reports a click, even a repeated one.
            Return New DRAVOLIOButtonInteractionResult With {
                .State = s,
                .ShouldInvalidate = changed,
                .IsClick = True
            }
        End Function

        ''' <summary>
        ''' Clears pointer state only; focus and Enabled stay as they are.
        ''' </summary>
        Public Function HandleCancel(state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
            Dim s = state
            Dim changed As Boolean = False

            If s.IsHovered Then
                s.IsHovered = False
                changed = True
            End If

            If s.IsPressed Then
                s.IsPressed = False
                changed = True
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = s,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' Clears hover, press and focus together, leaving only Enabled.
        ''' </summary>
        Public Function HandleHostLostFocus(state As DRAVOLIOButtonState) As DRAVOLIOButtonInteractionResult
            Dim s = state
            Dim changed As Boolean = False

            If s.IsHovered Then
                s.IsHovered = False
                changed = True
            End If

            If s.IsPressed Then
                s.IsPressed = False
                changed = True
            End If

            If s.IsFocused Then
                s.IsFocused = False
                changed = True
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = s,
                .ShouldInvalidate = changed
            }
        End Function

        ''' <summary>
        ''' Enabling restores nothing; hover and focus come back only through later pointer or focus
        ''' events.
        ''' </summary>
        Public Function HandleEnabledChanged(state As DRAVOLIOButtonState, isEnabled As Boolean) As DRAVOLIOButtonInteractionResult
            Dim s = state
            Dim changed As Boolean = False

            If s.IsEnabled <> isEnabled Then
                s.IsEnabled = isEnabled
                changed = True
            End If

            If Not isEnabled Then
                If s.IsHovered Then
                    s.IsHovered = False
                    changed = True
                End If

                If s.IsPressed Then
                    s.IsPressed = False
                    changed = True
                End If

                If s.IsFocused Then
                    s.IsFocused = False
                    changed = True
                End If
            End If

            Return New DRAVOLIOButtonInteractionResult With {
                .State = s,
                .ShouldInvalidate = changed
            }
        End Function

    End Class

End Namespace
