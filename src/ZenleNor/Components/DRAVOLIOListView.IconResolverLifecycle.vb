' Manages the subscription to the icon resolver's change notifications and the resolver's
' disposal. Attaching always detaches first, so switching resolvers never leaves two
' subscriptions. A resolver that does not implement the invalidation interface simply gets no
' subscription. Icon change events are posted to the UI thread through the bound runtime services
' before the repaint is requested.
Imports System.Windows.Forms
Imports ZenleNor.Controls
Imports ZenleNor.Icons
Imports ZenleNor.Diagnostics

Namespace ZenleNor.Components

Partial Public NotInheritable Class DRAVOLIOListView

#Region " Icon Resolver Lifecycle "

    Private Sub AttachIconResolverEvents()
        DetachIconResolverEvents()

        ' TryCast yields Nothing for resolvers without change notifications, which skips the
        ' subscription.
        _iconInvalidationSource = TryCast(_iconResolver, IMASIconInvalidationSource)
        If _iconInvalidationSource IsNot Nothing Then
            AddHandler _iconInvalidationSource.IconChanged, AddressOf OnIconChanged
        End If
    End Sub

    Private Sub DetachIconResolverEvents()
        ' A failed unsubscribe is swallowed, and the reference is still cleared so a later attach
        ' starts clean.
        If _iconInvalidationSource IsNot Nothing Then
            Try
                RemoveHandler _iconInvalidationSource.IconChanged, AddressOf OnIconChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "DetachIconResolverEvents", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Core\DRAVOLIOListView.IconResolverLifecycle.vb", 47)
            End Try

            _iconInvalidationSource = Nothing
        End If
    End Sub

    Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
        _runtimeServices = services
    End Sub

    ''' <summary>
    ''' The repaint is only requested through PostToUiThread. Without bound runtime services, no
    ''' repaint is requested from here.
    ''' </summary>
    Private Sub OnIconChanged(sender As Object, e As EventArgs)
        If _runtimeServices IsNot Nothing AndAlso
           _runtimeServices.PostToUiThread(Sub()
                                               Me.InvalidateVisual()
                                           End Sub,
                                           "DRAVOLIOListView.IconChanged") Then
            Return
        End If
    End Sub

    ''' <summary>
    ''' Always unsubscribes and drops the reference. It disposes the resolver only when this control
    ''' owns it. Dispose exceptions are swallowed so a resolver's failure cannot abort the control's
    ''' own teardown.
    ''' </summary>
    Private Sub DisposeOwnedIconResolver()
        DetachIconResolverEvents()

        If Not _ownsIconResolver Then
            _iconResolver = Nothing
            Return
        End If

        Dim disposable As IDisposable = TryCast(_iconResolver, IDisposable)
        If disposable IsNot Nothing Then
            Try
                disposable.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "DisposeOwnedIconResolver", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\List\ListView\Core\DRAVOLIOListView.IconResolverLifecycle.vb", 80)
            End Try
        End If

        _iconResolver = Nothing
    End Sub

#End Region

End Class

End Namespace
