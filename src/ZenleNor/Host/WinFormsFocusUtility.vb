' Finds the innermost focused control under a form and moves focus off it. GetDeepActiveControl
' follows ActiveControl through nested ContainerControls. ClearFocus uses that result to release
' capture, shift focus to the parent, clear the form's ActiveControl, focus the fallback and
' collapse any text selection, each step in its own Try so that one failure does not stop the
' rest.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Host
    Friend NotInheritable Class WinFormsFocusUtility
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Stops at the first control that is not a ContainerControl or has no ActiveControl and
        ''' returns the last one reached: form, then active UserControl, then active TextBox gives
        ''' the TextBox, and a form with no active control gives the form itself.
        ''' </summary>
        Friend Shared Function GetDeepActiveControl(root As Control) As Control
            If root Is Nothing Then Return Nothing

            Dim current As Control = root
            Dim last As Control = current

            Do While current IsNot Nothing
                last = current
                Dim container As ContainerControl = TryCast(current, ContainerControl)
                If container Is Nothing Then Exit Do
                current = container.ActiveControl
            Loop

            Return last
        End Function

        Friend Shared Sub ClearFocus(owner As Form, fallback As Control)
            If owner Is Nothing OrElse owner.IsDisposed Then Return

            Dim active As Control = GetDeepActiveControl(owner)
            If active Is Nothing Then
                FocusFallback(fallback)
                Return
            End If

            ' Skipped when the active control is the fallback, since focus is put back on it
            ' anyway.
            If Not ReferenceEquals(active, fallback) Then
                Try
                    active.Capture = False
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                End Try

                Try
                    Dim parent As Control = active.Parent
                    If parent IsNot Nothing AndAlso Not parent.IsDisposed Then
                        ' Focusing the parent pulls focus out of the active control before the
                        ' form's ActiveControl is cleared.
                        parent.Select()
                        parent.Focus()
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                End Try
            End If

            Try
                owner.ActiveControl = Nothing
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try

            FocusFallback(fallback)

            ' Runs after focus has moved, on the control found at the start; only the selection is
            ' collapsed, and the text is untouched.
            If TypeOf active Is TextBoxBase Then
                Try
                    DirectCast(active, TextBoxBase).SelectionLength = 0
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
                End Try
            End If
        End Sub

        Private Shared Sub FocusFallback(fallback As Control)
            Try
                If fallback IsNot Nothing AndAlso Not fallback.IsDisposed Then
                    fallback.Select()
                    fallback.Focus()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowNativeInterop(ex)
            End Try
        End Sub
    End Class
End Namespace
