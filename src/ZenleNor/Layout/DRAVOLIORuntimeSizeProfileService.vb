Namespace ZenleNor.Layout

    ''' <summary>
    ''' Both profiles pass through DRAVOLIOSizeProfile.Normalize before handlers see them.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSizeProfileChangedEventArgs
        Inherits EventArgs

        Public ReadOnly Property OldProfile As DRAVOLIOSizeProfile
        Public ReadOnly Property NewProfile As DRAVOLIOSizeProfile

        Friend Sub New(oldProfile As DRAVOLIOSizeProfile, newProfile As DRAVOLIOSizeProfile)
            Me.OldProfile = DRAVOLIOSizeProfile.Normalize(oldProfile)
            Me.NewProfile = DRAVOLIOSizeProfile.Normalize(newProfile)
        End Sub

        Public ReadOnly Property OldKind As DRAVOLIOSizeProfileKind
            Get
                Return OldProfile.Kind
            End Get
        End Property

        Public ReadOnly Property NewKind As DRAVOLIOSizeProfileKind
            Get
                Return NewProfile.Kind
            End Get
        End Property

    End Class

    ''' <summary>
    ''' DRAVOLIO Runtime Control Knob
    ''' -------------------------
    ''' هنا بنتحكم في الـ Size Profile الشغالة من مكان واحد.
    '''
    ''' يعني إيه Runtime هنا؟
    ''' ----------------------
    ''' يعني من مكان واحد نقدر نغير إعدادات شغالة حالياً من غير Restart.
    '''
    ''' المفهوم هنا:
    ''' --------------
    ''' - Current            : تعرف إيه هو Size Profile الشغالة دلوقتي.
    ''' - TryUse             : ابدأ استخدام Profile جديدة.
    ''' - ApplyAndSave       : ابدأ استخدامها وخزنها كإعداد دائم.
    ''' - SaveCurrent        : خزن الإعداد الحالي.
    ''' - Reset              : اعمل Reset.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIORuntimeSizeProfileService

        ' قفل بسيط لمنع تعارض عند تغيير Profile من أكثر من Thread.
        Private Shared ReadOnly _syncRoot As New Object()

        ' الـ Profile الجاري استخدامها الآن. تبدأ من Persistence مرة واحدة، ثم تبقى Runtime داخل Process.
        Private Shared _current As DRAVOLIOSizeProfile = DRAVOLIOSizeProfilePersistenceStore.LoadOrDefault()

        ' الاشتراك الداخلي بين مكونات المشروع فقط؛ لا نفتح Event public لأن الحدث لم يتهيأ تماماً للـ Public contract. 
        Friend Shared Event CurrentChangedInternal As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs)

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property Current As DRAVOLIOSizeProfile
            Get
                SyncLock _syncRoot
                    ' Reads take the same lock that TryUse takes for writes, and Normalize is
                    ' applied on every read.
                    Return DRAVOLIOSizeProfile.Normalize(_current)
                End SyncLock
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentKind As DRAVOLIOSizeProfileKind
            Get
                Return Current.Kind
            End Get
        End Property

        Friend Shared Function TryUse(kind As DRAVOLIOSizeProfileKind) As Boolean
            Return TryUse(DRAVOLIOSizeProfile.FromKind(kind))
        End Function

        Friend Shared Function TryUse(profile As DRAVOLIOSizeProfile) As Boolean
            Dim target As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            Dim previous As DRAVOLIOSizeProfile = Nothing
            Dim changed As Boolean = False

            SyncLock _syncRoot
                previous = DRAVOLIOSizeProfile.Normalize(_current)

                ' Profiles are compared by Kind only. A target with the same Kind but different
                ' scales is not applied, and the call returns False.
                If previous.Kind = target.Kind Then
                    Return False
                End If

                _current = target
                changed = True
            End SyncLock

            If changed Then
                ' The event is raised after the lock is released, so handlers run without holding
                ' _syncRoot. Sender is Nothing because the service is shared.
                RaiseEvent CurrentChangedInternal(Nothing, New DRAVOLIOSizeProfileChangedEventArgs(previous, target))
            End If

            Return changed
        End Function

        Friend Shared Sub Use(kind As DRAVOLIOSizeProfileKind)
            TryUse(kind)
        End Sub

        Friend Shared Sub Use(profile As DRAVOLIOSizeProfile)
            TryUse(profile)
        End Sub

        Friend Shared Function TryApplyAndSave(kind As DRAVOLIOSizeProfileKind) As Boolean
            Return TryApplyAndSave(DRAVOLIOSizeProfile.FromKind(kind))
        End Function

        Friend Shared Function TryApplyAndSave(profile As DRAVOLIOSizeProfile) As Boolean
            Dim target As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
            ' The profile is saved even when TryUse returns False. The result reports only whether
            ' the running profile changed, not whether the save worked.
            Dim changed As Boolean = TryUse(target)
            DRAVOLIOSizeProfilePersistenceStore.Save(target)
            Return changed
        End Function

        Friend Shared Sub ApplyAndSave(kind As DRAVOLIOSizeProfileKind)
            TryApplyAndSave(kind)
        End Sub

        Friend Shared Sub ApplyAndSave(profile As DRAVOLIOSizeProfile)
            TryApplyAndSave(profile)
        End Sub

        Friend Shared Function SaveCurrent() As Boolean
            Return DRAVOLIOSizeProfilePersistenceStore.Save(Current)
        End Function

        Friend Shared Sub Reset()
            ' Only the running profile changes here. The saved file keeps its old kind until
            ' SaveCurrent or an apply-and-save call.
            TryUse(DRAVOLIOSizeProfile.Default)
        End Sub

        ' ترجع قائمة Read-only بالبروفايلز المعيارية: Compact, Default, Comfortable, Large, TouchFriendly.
        Friend Shared Function GetAllProfiles() As IReadOnlyList(Of DRAVOLIOSizeProfile)
            ' A new array is built on each call, so no caller holds a list another caller can see.
            Return Array.AsReadOnly(New DRAVOLIOSizeProfile() {
                DRAVOLIOSizeProfile.Compact,
                DRAVOLIOSizeProfile.[Default],
                DRAVOLIOSizeProfile.Comfortable,
                DRAVOLIOSizeProfile.Large,
                DRAVOLIOSizeProfile.TouchFriendly
            })
        End Function

    End Class

End Namespace
