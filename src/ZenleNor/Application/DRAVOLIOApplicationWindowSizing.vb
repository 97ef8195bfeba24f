' Forwards size-profile queries, selections and saves for a window to the global runtime
' size-profile service. Event subscriptions are forwarded to the service's internal change event,
' so handlers fire for profile changes made through any window. Only Refresh touches this window's
' root host, relaying out the host for the current profile; selecting or saving a profile does not
' call it.
Imports ZenleNor.Host
Imports ZenleNor.Layout

Namespace ZenleNor.Application

    ''' <summary>
    ''' Window-facing view of the global size profile. All state lives in
    ''' DRAVOLIORuntimeSizeProfileService.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowSizing

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

        ''' <summary>
        ''' Subscribing here adds the handler to the service's shared event, and unsubscribing
        ''' removes it there; a null handler is ignored.
        ''' </summary>
        Public Custom Event CurrentChanged As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs)
            AddHandler(value As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
                If value IsNot Nothing Then AddHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, value
            End AddHandler
            RemoveHandler(value As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
                If value IsNot Nothing Then RemoveHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, value
            End RemoveHandler
            RaiseEvent(sender As Object, e As DRAVOLIOSizeProfileChangedEventArgs)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Always True, since every member reads or writes the shared service.
        ''' </summary>
        Public ReadOnly Property IsGlobalApplicationSizeProfile As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property Current As DRAVOLIOSizeProfile
            Get
                Return DRAVOLIORuntimeSizeProfileService.Current
            End Get
        End Property

        Public ReadOnly Property CurrentKind As DRAVOLIOSizeProfileKind
            Get
                Return DRAVOLIORuntimeSizeProfileService.CurrentKind
            End Get
        End Property

        Public Function GetAll() As IReadOnlyList(Of DRAVOLIOSizeProfile)
            Return DRAVOLIORuntimeSizeProfileService.GetAllProfiles()
        End Function

        Public Function TryUse(kind As DRAVOLIOSizeProfileKind) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryUse(kind)
        End Function

        Public Function TryUse(profile As DRAVOLIOSizeProfile) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryUse(profile)
        End Function

        ''' <summary>
        ''' The success flag from TryUse is discarded, so a rejected kind fails silently.
        ''' </summary>
        Public Sub Use(kind As DRAVOLIOSizeProfileKind)
            TryUse(kind)
        End Sub

        Public Sub Use(profile As DRAVOLIOSizeProfile)
            TryUse(profile)
        End Sub

        Public Function TryApplyAndSave(kind As DRAVOLIOSizeProfileKind) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryApplyAndSave(kind)
        End Function

        Public Function TryApplyAndSave(profile As DRAVOLIOSizeProfile) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryApplyAndSave(profile)
        End Function

        ''' <summary>
        ''' As with Use, a failed apply or save gives no signal to the caller.
        ''' </summary>
        Public Sub ApplyAndSave(kind As DRAVOLIOSizeProfileKind)
            TryApplyAndSave(kind)
        End Sub

        Public Sub ApplyAndSave(profile As DRAVOLIOSizeProfile)
            TryApplyAndSave(profile)
        End Sub

        Public Function SaveCurrent() As Boolean
            Return DRAVOLIORuntimeSizeProfileService.SaveCurrent()
        End Function

        ''' <summary>
        ''' Resets by selecting DRAVOLIOSizeProfile.Default, without saving it.
        ''' </summary>
        Public Sub Reset()
            TryUse(DRAVOLIOSizeProfile.Default)
        End Sub

        Public Sub Refresh()
            ' Does nothing once the host is disposed.
            If _rootHost Is Nothing OrElse _rootHost.IsDisposed Then Return
            _rootHost.RefreshSizeLayoutForRuntimeProfile()
        End Sub

    End Class

End Namespace
