' Public entry point for giving a Skia-hosted Windows Forms window one of six presentation
' profiles, optionally restoring and saving the user's choice under a persistence key. All
' shortcuts build a profile and options and hand them to ApplyCore. ApplyCore may swap in a stored
' profile, asks DRAVOLIOWindowPresentationPlanner for a target state and applies its bounds and
' window state to the owner form. It then has the root host recompute its size layout and repaint.
' The applied profile and options stay in fields that SaveCurrent reads when the form closes or
' finishes resizing, and those handlers exist only while saving is requested and until Dispose.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Windows.Forms
Imports ZenleNor.Host
Imports ZenleNor.Layout

Namespace ZenleNor.Application

    ''' <summary>
    ''' Bound to one form and one root host for its whole lifetime; this class disposes neither of
    ''' them.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowPresentation
        Implements IDisposable

        Private ReadOnly _owner As Form
        ''' <summary>
        ''' Required at construction. RefreshLayout still checks IsDisposed because the host can be
        ''' disposed before this object is.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Reported through CurrentProfile until the first apply completes, and normalized on every
        ''' read.
        ''' </summary>
        Private _currentProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Standard
        ''' <summary>
        ''' Nothing until ApplyCore first completes, which is why the parameterless SaveCurrent can
        ''' return False.
        ''' </summary>
        Private _currentOptions As DRAVOLIOWindowPresentationOptions
        Private _disposed As Boolean
        ''' <summary>
        ''' Keeps AttachEvents and DetachEvents idempotent across repeated applies.
        ''' </summary>
        Private _eventsAttached As Boolean

        Friend Sub New(ByVal owner As Form, ByVal rootHost As DRAVOLIOSkiaRootHost)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

            Me._owner = owner
            Me._rootHost = rootHost
        End Sub

        Friend ReadOnly Property CurrentProfile As DRAVOLIOWindowPresentationProfile
            Get
                Return DRAVOLIOWindowPresentationProfile.Normalize(Me._currentProfile)
            End Get
        End Property

        ''' <summary>
        ''' Public while CurrentProfile is Friend, so code outside the assembly sees only the kind.
        ''' </summary>
        Public ReadOnly Property CurrentProfileKind As DRAVOLIOWindowPresentationProfileKind
            Get
                Return Me.CurrentProfile.Kind
            End Get
        End Property

        ''' <summary>
        ''' Returns a new read-only list on each call, ordered Utility, Compact, Standard, Spacious,
        ''' Productive, Immersive.
        ''' </summary>
        Public Function GetAllProfileKinds() As IReadOnlyList(Of DRAVOLIOWindowPresentationProfileKind)
            Return Array.AsReadOnly(New DRAVOLIOWindowPresentationProfileKind() {
                DRAVOLIOWindowPresentationProfileKind.Utility,
                DRAVOLIOWindowPresentationProfileKind.Compact,
                DRAVOLIOWindowPresentationProfileKind.Standard,
                DRAVOLIOWindowPresentationProfileKind.Spacious,
                DRAVOLIOWindowPresentationProfileKind.Productive,
                DRAVOLIOWindowPresentationProfileKind.Immersive
            })
        End Function

        ''' <summary>
        ''' Uses the same order as GetAllProfileKinds, so the two lists line up index by index.
        ''' </summary>
        Friend Function GetAllProfiles() As IReadOnlyList(Of DRAVOLIOWindowPresentationProfile)
            Return Array.AsReadOnly(New DRAVOLIOWindowPresentationProfile() {
                DRAVOLIOWindowPresentationProfile.Utility,
                DRAVOLIOWindowPresentationProfile.Compact,
                DRAVOLIOWindowPresentationProfile.Standard,
                DRAVOLIOWindowPresentationProfile.Spacious,
                DRAVOLIOWindowPresentationProfile.Productive,
                DRAVOLIOWindowPresentationProfile.Immersive
            })
        End Function

        ''' <summary>
        ''' Each Use* shortcut applies one fixed profile kind with one-shot options centred on
        ''' screen. These shortcuts pass no persistence key of their own.
        ''' </summary>
        Public Function UseUtility() As DRAVOLIOApplicationWindowPresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(DRAVOLIOWindowPresentationProfileKind.Utility),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        Public Function UseStandard() As DRAVOLIOApplicationWindowPresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(DRAVOLIOWindowPresentationProfileKind.Standard),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        Public Function UseCompact() As DRAVOLIOApplicationWindowPresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(DRAVOLIOWindowPresentationProfileKind.Compact),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        Public Function UseSpacious() As DRAVOLIOApplicationWindowPresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(DRAVOLIOWindowPresentationProfileKind.Spacious),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        Public Function UseProductive() As DRAVOLIOApplicationWindowPresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(DRAVOLIOWindowPresentationProfileKind.Productive),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        Public Function UseImmersive() As DRAVOLIOApplicationWindowPresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(DRAVOLIOWindowPresentationProfileKind.Immersive),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        ''' <summary>
        ''' Here the starting profile defaults to Standard. ApplyCore may replace it with the kind
        ''' stored under persistenceKey.
        ''' </summary>
        Public Function UseUserPreferences(
            ByVal persistenceKey As String,
            Optional ByVal profileKind As DRAVOLIOWindowPresentationProfileKind = DRAVOLIOWindowPresentationProfileKind.Standard
        ) As DRAVOLIOApplicationWindowPresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(profileKind),
                DRAVOLIOWindowPresentationOptions.UserPreferences(persistenceKey))
        End Function

        Public Function Apply(ByVal profileKind As DRAVOLIOWindowPresentationProfileKind) As DRAVOLIOApplicationWindowPresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(profileKind),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        ''' <summary>
        ''' Same as the one-argument Apply, except that the caller chooses the startup placement.
        ''' </summary>
        Public Function Apply(
            ByVal profileKind As DRAVOLIOWindowPresentationProfileKind,
            ByVal startupPlacement As DRAVOLIOWindowStartupPlacement
        ) As DRAVOLIOApplicationWindowPresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(profileKind),
                DRAVOLIOWindowPresentationOptions.OneShot(startupPlacement))
        End Function
        ''' <summary>
        ''' The profile is settled before planning, the plan reaches the form before the fields are
        ''' updated, and the save handlers are wired only once the fields hold the options they will
        ''' read.
        ''' </summary>
        Friend Function ApplyCore(
                    ByVal profile As DRAVOLIOWindowPresentationProfile,
                    Optional ByVal options As DRAVOLIOWindowPresentationOptions = Nothing
                ) As DRAVOLIOApplicationWindowPresentation
            Me.ThrowIfDisposed()

            Dim targetProfile As DRAVOLIOWindowPresentationProfile =
                        DRAVOLIOWindowPresentationProfile.Normalize(profile)

            ' Options depend on the profile they are normalized with, so they are normalized again
            ' whenever a stored profile replaces it.
            Dim targetOptions As DRAVOLIOWindowPresentationOptions =
                        DRAVOLIOWindowPresentationOptions.Normalize(options, targetProfile)

            Dim savedState As DRAVOLIOWindowPresentationState = Nothing
            Dim plan As DRAVOLIOWindowPresentationState

            ' A blank key or no restore request skips the store entirely, leaving savedState as
            ' Nothing for the planner.
            If targetOptions.RestoreUserChoice AndAlso
               Not String.IsNullOrWhiteSpace(targetOptions.PersistenceKey) Then

                savedState = DRAVOLIOWindowPresentationStore.Load(targetOptions.PersistenceKey)

                ' The stored profile kind is used only when RestoreProfileChoice is set and a
                ' state exists. The loaded state is passed to the planner in both cases.
                If targetOptions.RestoreProfileChoice AndAlso savedState IsNot Nothing Then
                    targetProfile = DRAVOLIOWindowPresentationProfile.FromKind(savedState.ProfileKind)
                    targetOptions = DRAVOLIOWindowPresentationOptions.Normalize(targetOptions, targetProfile)
                End If
            End If

            plan = DRAVOLIOWindowPresentationPlanner.Plan(
                        Me._owner,
                        targetProfile,
                        targetOptions,
                        savedState)

            ApplyPlan(plan)

            ' Set only after ApplyPlan has run, so a later capture pairs the window with the
            ' profile that was really applied.
            Me._currentProfile = targetProfile
            Me._currentOptions = targetOptions

            ' Re-evaluated on every apply. A later one-shot apply therefore unhooks the handlers
            ' an earlier user-preference apply attached.
            If targetOptions.SaveUserChoice AndAlso
               Not String.IsNullOrWhiteSpace(targetOptions.PersistenceKey) Then
                AttachEvents()
            Else
                DetachEvents()
            End If

            ' Switched before RefreshLayout, so the host recomputes its layout for the newly
            ' chosen size profile.
            If targetOptions.ApplySizeProfile Then
                DRAVOLIORuntimeSizeProfileService.TryUse(targetOptions.SizeProfileKind)
            End If

            Me.RefreshLayout()

            Return Me
        End Function
        ''' <summary>
        ''' Forces the given profile by turning off RestoreProfileChoice, then writes the result
        ''' immediately under persistenceKey.
        ''' </summary>
        Public Function ApplyAndSave(
            ByVal profileKind As DRAVOLIOWindowPresentationProfileKind,
            ByVal persistenceKey As String
        ) As DRAVOLIOApplicationWindowPresentation
            Dim options As DRAVOLIOWindowPresentationOptions =
                DRAVOLIOWindowPresentationOptions.UserPreferences(persistenceKey)

            options.RestoreProfileChoice = False

            Me.ApplyCore(DRAVOLIOWindowPresentationProfile.FromKind(profileKind), options)
            Me.SaveCurrent(persistenceKey)

            Return Me
        End Function

        ''' <summary>
        ''' False before the first apply or when the current key is blank. Otherwise it saves under
        ''' the current options' key.
        ''' </summary>
        Public Function SaveCurrent() As Boolean
            Me.ThrowIfDisposed()

            If Me._currentOptions Is Nothing OrElse
               String.IsNullOrWhiteSpace(Me._currentOptions.PersistenceKey) Then
                Return False
            End If

            Return Me.SaveCurrent(Me._currentOptions.PersistenceKey)
        End Function

        ''' <summary>
        ''' The planner captures the owner's current window, tagged with CurrentProfile, and the
        ''' store's result is returned unchanged. A blank key returns False without saving.
        ''' </summary>
        Public Function SaveCurrent(ByVal persistenceKey As String) As Boolean
            Me.ThrowIfDisposed()

            If String.IsNullOrWhiteSpace(persistenceKey) Then Return False

            Dim state As DRAVOLIOWindowPresentationState =
                DRAVOLIOWindowPresentationPlanner.Capture(Me._owner, Me.CurrentProfile)

            Return DRAVOLIOWindowPresentationStore.Save(persistenceKey, state)
        End Function

        ''' <summary>
        ''' Nothing means there is nothing to apply, and the form is left as it is.
        ''' </summary>
        Private Sub ApplyPlan(ByVal plan As DRAVOLIOWindowPresentationState)
            If plan Is Nothing Then Return

            ' The prior state is kept so the final step can tell whether the window started out
            ' minimized.
            Dim previousState As FormWindowState = Me._owner.WindowState

            If previousState <> FormWindowState.Normal Then
                Me._owner.WindowState = FormWindowState.Normal
            End If

            ' Bounds with no positive width and height are ignored, so the form keeps its
            ' position, size and MinimumSize.
            If plan.Bounds.Width > 0 AndAlso plan.Bounds.Height > 0 Then
                ' Manual start position makes the form keep the Location it is given when first
                ' shown, so the planned placement is not replaced.
                Me._owner.StartPosition = FormStartPosition.Manual
                Me._owner.Bounds = plan.Bounds
                Me._owner.MinimumSize = New Size(DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleWidth, DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleHeight)
            End If

            ' A maximized plan maximizes the window, and any other plan leaves it Normal. For
            ' example, a previously minimized window skips the ElseIf but was already made Normal
            ' by the first step.
            If plan.WindowState = FormWindowState.Maximized Then
                Me._owner.WindowState = FormWindowState.Maximized
            ElseIf previousState <> FormWindowState.Minimized Then
                Me._owner.WindowState = FormWindowState.Normal
            End If
        End Sub

        ''' <summary>
        ''' Without the flag, every apply would stack another set of handlers, and a single close
        ''' would save several times.
        ''' </summary>
        Private Sub AttachEvents()
            If Me._eventsAttached Then Return

            AddHandler Me._owner.FormClosing, AddressOf OwnerForm_FormClosing
            AddHandler Me._owner.ResizeEnd, AddressOf OwnerForm_ResizeEnd
            AddHandler Me._owner.Disposed, AddressOf OwnerForm_Disposed

            Me._eventsAttached = True
        End Sub

        ''' <summary>
        ''' AddressOf yields delegates equal to the ones added, so RemoveHandler detaches the same
        ''' three handlers.
        ''' </summary>
        Private Sub DetachEvents()
            If Not Me._eventsAttached Then Return

            RemoveHandler Me._owner.FormClosing, AddressOf OwnerForm_FormClosing
            RemoveHandler Me._owner.ResizeEnd, AddressOf OwnerForm_ResizeEnd
            RemoveHandler Me._owner.Disposed, AddressOf OwnerForm_Disposed

            Me._eventsAttached = False
        End Sub

        ''' <summary>
        ''' Reads the key from the options that are current when the event fires.
        ''' </summary>
        Private Sub OwnerForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
            Me.SaveCurrent()
        End Sub

        Private Sub OwnerForm_ResizeEnd(ByVal sender As Object, ByVal e As EventArgs)
            Me.SaveCurrent()
        End Sub

        ''' <summary>
        ''' Ties this object's lifetime to the form's, so the handlers are removed once the form is
        ''' gone.
        ''' </summary>
        Private Sub OwnerForm_Disposed(ByVal sender As Object, ByVal e As EventArgs)
            Me.Dispose()
        End Sub

        ''' <summary>
        ''' Layout is recomputed for the runtime size profile before the redraw is requested, so the
        ''' repaint uses the new sizes. A disposed host is skipped silently, and other exceptions
        ''' from the host reach ApplyCore's caller.
        ''' </summary>
        Private Sub RefreshLayout()
            If Me._rootHost Is Nothing OrElse Me._rootHost.IsDisposed Then Return

            Me._rootHost.RefreshSizeLayoutForRuntimeProfile()
            Me._rootHost.RequestInvalidate()
        End Sub

        Private Sub ThrowIfDisposed()
            If Me._disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindowPresentation))
            End If
        End Sub

        ''' <summary>
        ''' Idempotent; it detaches the handlers but disposes neither the form nor the root host.
        ''' Later applies and saves throw ObjectDisposedException.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Me._disposed Then Return

            Me._disposed = True
            Me.DetachEvents()
        End Sub

    End Class

End Namespace
