' Finds the innermost focused control of a form by following ActiveControl through nested
' container controls, then moves focus away from it to a fallback. ClearFocus releases mouse
' capture and gives focus to the active control's parent. It then clears the form's ActiveControl,
' focuses the fallback, and collapses any text selection in a text box that had focus. Each
' WinForms call sits in its own Try, so one failing step does not stop the rest.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports JalriRex.Diagnostics

Namespace JalriRex.Host
    Friend NotInheritable Class WinFormsFocusUtility

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The walk stops at the first control that is not a ContainerControl or whose
        ''' ActiveControl is Nothing: Form, then UserControl, then TextBox returns the TextBox, and
        ''' a form with no active control returns the form itself.
        ''' </summary>
        Public Shared Function GetDeepActiveControl(root As Control) As Control
            If root Is Nothing Then Return Nothing

            Dim current As Control = root
            Dim deepest As Control = current

            Do While current IsNot Nothing
                deepest = current
                Dim containerControl = TryCast(current, ContainerControl)
                If containerControl Is Nothing Then
                    Exit Do
                End If

                current = containerControl.ActiveControl
            Loop

            Return deepest
        End Function

        Public Shared Sub ClearFocus(owner As Form, fallback As Control)
            If owner Is Nothing OrElse owner.IsDisposed Then Exit Sub

            Dim activeControl = GetDeepActiveControl(owner)
            If activeControl Is Nothing Then
                FocusFallback(fallback)
                Exit Sub
            End If

            ' When the active control is already the fallback, the capture and parent steps are
            ' skipped, but the form's ActiveControl is still cleared and the fallback refocused.
            If Not ReferenceEquals(activeControl, fallback) Then
                Try
                    activeControl.Capture = False
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ClearFocus")
                End Try

                Try
                    Dim parent = activeControl.Parent
                    If parent IsNot Nothing AndAlso Not parent.IsDisposed Then
                        parent.Select()
                        parent.Focus()
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ClearFocus")
                End Try
            End If

            Try
                owner.ActiveControl = Nothing
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ClearFocus")
            End Try

            FocusFallback(fallback)

            ' Sets the selection length to zero on the text box that had focus, leaving only its
            ' caret position.
            If TypeOf activeControl Is TextBoxBase Then
                Try
                    CType(activeControl, TextBoxBase).SelectionLength = 0
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "ClearFocus")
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
                DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "FocusFallback")
            End Try
        End Sub

    End Class
End Namespace
