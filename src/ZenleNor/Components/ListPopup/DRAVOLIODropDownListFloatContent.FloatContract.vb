' Connects the popup list to the float runtime. When the popup opens, the runtime attaches a
' session; when it closes, the runtime detaches it. The stored session is later used to request
' repaints and to close the popup after a row is chosen. The input-policy properties ask the
' runtime for pointer input only, and ask it to close the popup and swallow the press when the
' pointer goes down outside it. Detaching clears the session and every piece of transient hover
' and drag state.
Option Strict On
Option Explicit On

Imports ZenleNor.Theming

Namespace ZenleNor.Components.ListPopup

    Partial Friend NotInheritable Class DRAVOLIODropDownListFloatContent
        Implements ZenleNor.FloatRuntime.IMASFloatContent,
                   ZenleNor.FloatRuntime.IMASFloatInputPolicy,
                   ZenleNor.FloatRuntime.IMASFloatRenderableContent,
                   ZenleNor.FloatRuntime.IMASFloatRoutedInputContent,
                   ZenleNor.FloatRuntime.IMASFloatPointerMoveChangeAwareContent

        Public ReadOnly Property Name As String
            Get
                Return NameOf(DRAVOLIODropDownListFloatContent)
            End Get
        End Property

        Public Sub AttachSession(session As ZenleNor.FloatRuntime.IMASFloatSession) Implements ZenleNor.FloatRuntime.IMASFloatContent.AttachSession
            ' A disposed instance ignores attachment, so no session is stored after Dispose and
            ' the opened callback cannot fire late.
            If _disposed Then Return

            _session = session
            ' Only the first attachment raises the opened callback; later attachments of the same
            ' instance do not repeat it.
            RaiseOpenedOnce()
        End Sub

        Public Sub DetachSession() Implements ZenleNor.FloatRuntime.IMASFloatContent.DetachSession
            _session = Nothing
            _hoverIndex = -1
            _isOverScrollbar = False
            _scrollDragging = False

            ' Any scroll interaction still in progress is cancelled so it cannot continue after
            ' the close. A failure here is swallowed so that the closed callback below still runs.
            Try
                _scroll?.CancelInteraction()
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "DetachSession")
            End Try

            RaiseClosedOnce()
        End Sub

        Public ReadOnly Property AcceptsPointerInput As Boolean Implements ZenleNor.FloatRuntime.IMASFloatInputPolicy.AcceptsPointerInput
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements ZenleNor.FloatRuntime.IMASFloatInputPolicy.AcceptsKeyboardInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property AcceptsTextInput As Boolean Implements ZenleNor.FloatRuntime.IMASFloatInputPolicy.AcceptsTextInput
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements ZenleNor.FloatRuntime.IMASFloatInputPolicy.CloseOnOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property SwallowOutsidePointer As Boolean Implements ZenleNor.FloatRuntime.IMASFloatInputPolicy.SwallowOutsidePointer
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property CloseOnEscape As Boolean Implements ZenleNor.FloatRuntime.IMASFloatInputPolicy.CloseOnEscape
            Get
                ' Escape does not close the popup through this policy, which matches
                ' AcceptsKeyboardInput returning False.
                Return False
            End Get
        End Property

    End Class

End Namespace
