' Wraps one overlay content with its rectangle and its transition options. At construction it
' checks that the content's input flags and the input interfaces it implements fit its overlay
' kind. The content object also serves as the policy, so validation and later reads use its live
' flag values. Bounds pass through OverlaySystemConstitution.AssertLegalBounds both at
' construction and in SetBounds. The lifecycle runs one way: NotifyOpened calls OnOpen at most
' once, and only before close. CloseLayer cancels any interaction, calls OnClose only if the layer
' was opened, and disposes the content at most once.
Imports SkiaSharp

Namespace JalriRex.Overlay

    ''' <summary>
    ''' Internal overlay entity used by OverlayHost.
    ''' Wraps one content with:
    ''' - explicit bounds only
    ''' - one input policy (the content itself) set at construction time
    ''' - one transition/fade concern
    ''' </summary>
    Friend NotInheritable Class OverlayLayer

        Private _bounds As SKRect
        ''' <summary>
        ''' _opened, _closed and _disposed only ever change from False to True, and nothing resets
        ''' them.
        ''' </summary>
        Private _opened As Boolean
        Private _closed As Boolean
        Private _disposed As Boolean

        ''' <summary>
        ''' Single-writer property.
        ''' Do not write private field _bounds outside constructor or SetBounds.
        ''' </summary>
        Public ReadOnly Property Bounds As SKRect
            Get
                Return _bounds
            End Get
        End Property

        Public ReadOnly Property Content As OverlayContent

        Public ReadOnly Property Policy As IOverlayInputPolicy

        Public Property Transition As OverlayTransitionOptions

        Public ReadOnly Property IsOpened As Boolean
            Get
                Return _opened
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return _closed
            End Get
        End Property

        Public Sub New(content As OverlayContent, bounds As SKRect,
                       Optional transition As OverlayTransitionOptions = Nothing)

            If content Is Nothing Then
                Throw New ArgumentNullException("content")
            End If

            ' Bounds are checked before any state is stored, so a rejected rectangle aborts
            ' construction.
            OverlaySystemConstitution.AssertLegalBounds(bounds, "OverlayLayer")

            _Content = content
            ' Policy and Content are the same object, so the policy flags are read from the
            ' content on every access rather than copied.
            _Policy = content
            _bounds = bounds
            ' A Nothing transition falls back to OverlayTransitionOptions.DefaultValue.
            Me.Transition = If(transition, OverlayTransitionOptions.DefaultValue)

            ' Flag rules are checked before capability rules, and any violation throws
            ' InvalidOperationException, so no layer is created. ValidateCapabilities has no Case
            ' Else because an unknown kind has already been rejected here.
            ValidatePolicy()
            ValidateCapabilities()
        End Sub

        ''' <summary>
        ''' Internal semantic bounds writer.
        ''' OverlayHost is the orchestration center for legal bounds updates.
        ''' </summary>
        Public Sub SetBounds(bounds As SKRect)
            ' The check runs before the assignment, so an illegal rectangle throws and leaves the
            ' previous bounds unchanged.
            OverlaySystemConstitution.AssertLegalBounds(bounds, "SetBounds")
            _bounds = bounds
        End Sub

        Private Sub ValidatePolicy()

            ' Each kind has its own rule set, and a kind not listed here throws. A new OverlayKind
            ' value therefore needs a case in this method.
            Select Case Policy.Kind

                Case OverlayKind.Adorner
                    ' An adorner must have all seven flags False. Setting any one of them to True,
                    ' for example RequiresPreciseHitTest alone, throws.
                    If Policy.AcceptsPointerInput OrElse
                       Policy.AcceptsKeyboardInput OrElse
                       Policy.BlocksInputBehind OrElse
                       Policy.CloseOnOutsidePointer OrElse
                       Policy.SwallowOutsidePointer OrElse
                       Policy.WantsPointerCaptureOutside OrElse
                       Policy.RequiresPreciseHitTest Then
                        Throw New InvalidOperationException(
                            "AdornerOverlay must be visual only: no pointer, keyboard, blocking, outside behavior, capture, or hit-test.")
                    End If

                ' A passive overlay may still accept pointer input and request a precise hit-test.
                ' It may not take keyboard input or do anything outside its bounds.
                Case OverlayKind.Passive
                    If Policy.AcceptsKeyboardInput Then
                        Throw New InvalidOperationException(
                            "PassiveOverlay cannot accept keyboard input.")
                    End If

                    If Policy.BlocksInputBehind OrElse
                       Policy.CloseOnOutsidePointer OrElse
                       Policy.SwallowOutsidePointer OrElse
                       Policy.WantsPointerCaptureOutside Then
                        Throw New InvalidOperationException(
                            "PassiveOverlay cannot block, close, swallow, or capture outside pointer input.")
                    End If

                ' For example, BlocksInputBehind True with both Accepts flags False passes the
                ' first check and fails the second.
                Case OverlayKind.Blocking
                    If Not Policy.BlocksInputBehind Then
                        Throw New InvalidOperationException(
                            "BlockingOverlay must block input behind.")
                    End If

                    If Not Policy.AcceptsPointerInput AndAlso
                       Not Policy.AcceptsKeyboardInput Then
                        Throw New InvalidOperationException(
                            "BlockingOverlay must accept pointer input, keyboard input, or both.")
                    End If

                ' These kinds follow the same input rule as Blocking, but the blocking requirement
                ' is reversed: blocking input behind is forbidden.
                Case OverlayKind.Popup, OverlayKind.ChildPopup
                    If Policy.BlocksInputBehind Then
                        Throw New InvalidOperationException(
                            "PopupOverlay/ChildPopupOverlay cannot block input behind. Use BlockingOverlay instead.")
                    End If

                    If Not Policy.AcceptsPointerInput AndAlso
                       Not Policy.AcceptsKeyboardInput Then
                        Throw New InvalidOperationException(
                            "PopupOverlay/ChildPopupOverlay must accept pointer input, keyboard input, or both.")
                    End If

                Case Else
                    Throw New InvalidOperationException("Unknown OverlayKind.")
            End Select
        End Sub

        Private Sub ValidateCapabilities()

            ' These capabilities come from the interfaces the content type implements, independent
            ' of the policy flags. The checks below keep the two consistent.
            Dim hasHitTest As Boolean = TypeOf Content Is IOverlayPointerHitTest
            Dim hasOutside As Boolean = TypeOf Content Is IOverlayOutsidePointerHandler
            Dim hasKeyboard As Boolean = TypeOf Content Is IOverlayKeyboardHandler
            Dim hasText As Boolean = TypeOf Content Is IOverlayTextInputHandler

            Select Case Policy.Kind

                Case OverlayKind.Adorner
                    If hasHitTest OrElse hasOutside OrElse hasKeyboard OrElse hasText Then
                        Throw New InvalidOperationException(
                            "AdornerOverlay cannot implement input capabilities.")
                    End If

                ' A passive overlay may implement IOverlayPointerHitTest but none of the other
                ' three input interfaces.
                Case OverlayKind.Passive
                    If hasOutside OrElse hasKeyboard OrElse hasText Then
                        Throw New InvalidOperationException(
                            "PassiveOverlay cannot implement outside, keyboard, or text input capabilities.")
                    End If

                ' The hit-test interface is required only when RequiresPreciseHitTest is True. For
                ' example, a Popup with AcceptsKeyboardInput False that implements
                ' IOverlayTextInputHandler fails the second check.
                Case OverlayKind.Popup, OverlayKind.Blocking, OverlayKind.ChildPopup
                    If Policy.RequiresPreciseHitTest AndAlso Not hasHitTest Then
                        Throw New InvalidOperationException(
                            "Overlay requires precise hit-test but does not implement IOverlayPointerHitTest.")
                    End If

                    If Not Policy.AcceptsKeyboardInput AndAlso (hasKeyboard OrElse hasText) Then
                        Throw New InvalidOperationException(
                            "Overlay implements keyboard/text capabilities but policy does not allow keyboard input.")
                    End If
            End Select

            ' This applies to every kind. For an adorner it is already caught by ValidatePolicy. A
            ' passive overlay with RequiresPreciseHitTest True and AcceptsPointerInput False fails
            ' here.
            If Policy.RequiresPreciseHitTest AndAlso Not Policy.AcceptsPointerInput Then
                Throw New InvalidOperationException(
                    "RequiresPreciseHitTest requires AcceptsPointerInput.")
            End If
        End Sub

        Public Sub NotifyOpened()
            ' The call returns silently if the layer is already opened, closed or disposed, so
            ' OnOpen runs at most once and never after CloseLayer.
            If _opened OrElse _closed OrElse _disposed Then Return
            _opened = True

            Content.OnOpen()
        End Sub

        Public Sub CloseLayer()
            If _closed Then Return
            ' _closed is set before any content callback, so a reentrant CloseLayer from inside
            ' CancelInteraction or OnClose returns at once.
            _closed = True

            Try
                ' Exceptions from CancelInteraction are swallowed. An exception from OnClose is
                ' not, but the Finally block still disposes the content before it propagates.
                Try
                    Content.CancelInteraction()
                Catch ex As Exception
                    ' Cancel must not prevent already committed close.
                End Try

                ' OnClose is paired only with an earlier OnOpen. Closing a layer that never opened
                ' skips it but still disposes the content.
                If _opened Then
                    Content.OnClose()
                End If
            Finally
                DisposeContentOnce()
            End Try
        End Sub

        Private Sub DisposeContentOnce()
            If _disposed Then Return
            ' _disposed is set before Dispose is called, so a Dispose that throws is still
            ' recorded and never retried.
            _disposed = True

            ' Content that does not implement IDisposable is only marked as disposed.
            If TypeOf Content Is IDisposable Then
                DirectCast(Content, IDisposable).Dispose()
            End If
        End Sub

        ''' <summary>
        ''' Copies the kind and all seven flags from the source once, so later reads do not reflect
        ''' any change in the source's values.
        ''' </summary>
        Private NotInheritable Class OverlayInputPolicySnapshot
            Implements IOverlayInputPolicy

            Public Sub New(source As IOverlayInputPolicy)
                If source Is Nothing Then Throw New ArgumentNullException("source")

                Kind = source.Kind
                BlocksInputBehind = source.BlocksInputBehind
                AcceptsPointerInput = source.AcceptsPointerInput
                AcceptsKeyboardInput = source.AcceptsKeyboardInput
                CloseOnOutsidePointer = source.CloseOnOutsidePointer
                SwallowOutsidePointer = source.SwallowOutsidePointer
                WantsPointerCaptureOutside = source.WantsPointerCaptureOutside
                RequiresPreciseHitTest = source.RequiresPreciseHitTest
            End Sub

            Public ReadOnly Property Kind As OverlayKind Implements IOverlayInputPolicy.Kind
            Public ReadOnly Property BlocksInputBehind As Boolean Implements IOverlayInputPolicy.BlocksInputBehind
            Public ReadOnly Property AcceptsPointerInput As Boolean Implements IOverlayInputPolicy.AcceptsPointerInput
            Public ReadOnly Property AcceptsKeyboardInput As Boolean Implements IOverlayInputPolicy.AcceptsKeyboardInput
            Public ReadOnly Property CloseOnOutsidePointer As Boolean Implements IOverlayInputPolicy.CloseOnOutsidePointer
            Public ReadOnly Property SwallowOutsidePointer As Boolean Implements IOverlayInputPolicy.SwallowOutsidePointer
            Public ReadOnly Property WantsPointerCaptureOutside As Boolean Implements IOverlayInputPolicy.WantsPointerCaptureOutside
            Public ReadOnly Property RequiresPreciseHitTest As Boolean Implements IOverlayInputPolicy.RequiresPreciseHitTest
        End Class

    End Class

End Namespace
