' Applies a window presentation profile to a Windows Forms window and, when asked, restores and
' saves the user's chosen profile, bounds and window state under a persistence key. Every public
' apply path goes through ApplyCore. ApplyCore normalizes the profile and options, may load a
' stored state from DRAVOLIOWindowPresentationStore, has DRAVOLIOWindowPresentationPlanner build a
' plan, applies that plan to the owner form and then runs the layout-invalidation callback. The
' applied profile and options stay in fields, so SaveCurrent can capture and store the live window
' later from the form's FormClosing and ResizeEnd handlers. Those handlers are attached only while
' the options ask for saving, and they are removed on Dispose, which itself runs when the owner
' form is disposed.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Windows.Forms

Namespace ZenleNor.Application

    ''' <summary>
    ''' Each instance is bound to one form for its whole lifetime; the form is never replaced here
    ''' and is never disposed by this class.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationLayeredScenePresentation
        Implements IDisposable

        Private ReadOnly _owner As Form
        ''' <summary>
        ''' Optional callback run at the end of each apply. It may be Nothing, and any exception it
        ''' throws is swallowed by RefreshLayeredScene.
        ''' </summary>
        Private ReadOnly _invalidateLayout As Action

        ''' <summary>
        ''' CurrentProfile reports this value until the first apply completes, and it is always read
        ''' through Normalize.
        ''' </summary>
        Private _currentProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Utility
        ''' <summary>
        ''' Stays Nothing until ApplyCore first completes, so the parameterless SaveCurrent returns
        ''' False before then.
        ''' </summary>
        Private _currentOptions As DRAVOLIOWindowPresentationOptions
        ''' <summary>
        ''' Guards AttachEvents and DetachEvents, so each form handler is registered at most once.
        ''' </summary>
        Private _eventsAttached As Boolean
        Private _disposed As Boolean

        Friend Sub New(ByVal owner As Form, ByVal invalidateLayout As Action)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))

            Me._owner = owner
            Me._invalidateLayout = invalidateLayout
        End Sub

        ''' <summary>
        ''' Normalizes on every read, so callers get the normalized form even of the field's initial
        ''' value.
        ''' </summary>
        Friend ReadOnly Property CurrentProfile As DRAVOLIOWindowPresentationProfile
            Get
                Return DRAVOLIOWindowPresentationProfile.Normalize(Me._currentProfile)
            End Get
        End Property

        Friend ReadOnly Property CurrentProfileKind As DRAVOLIOWindowPresentationProfileKind
            Get
                Return Me.CurrentProfile.Kind
            End Get
        End Property

        ''' <summary>
        ''' Builds a new array on each call, in the fixed order Utility, Compact, Standard,
        ''' Spacious, Productive, Immersive. The read-only wrapper stops callers from changing the
        ''' list.
        ''' </summary>
        Friend Function GetAllProfileKinds() As IReadOnlyList(Of DRAVOLIOWindowPresentationProfileKind)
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
        ''' Uses the same order as GetAllProfileKinds, so index i of one list matches index i of the
        ''' other.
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
        ''' The Use* shortcuts and the one-argument Apply pass a fixed profile kind with one-shot
        ''' options that place the window at CenterOnScreen.
        ''' </summary>
        Friend Function UseUtility() As DRAVOLIOApplicationLayeredScenePresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(DRAVOLIOWindowPresentationProfileKind.Utility),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        Friend Function UseCompact() As DRAVOLIOApplicationLayeredScenePresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(DRAVOLIOWindowPresentationProfileKind.Compact),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        Friend Function UseStandard() As DRAVOLIOApplicationLayeredScenePresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(DRAVOLIOWindowPresentationProfileKind.Standard),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        ''' <summary>
        ''' Passes user-preference options keyed by persistenceKey. profileKind is the starting
        ''' profile, and ApplyCore may replace it with a stored profile kind.
        ''' </summary>
        Friend Function UseUserPreferences(
            ByVal persistenceKey As String,
            Optional ByVal profileKind As DRAVOLIOWindowPresentationProfileKind = DRAVOLIOWindowPresentationProfileKind.Utility
        ) As DRAVOLIOApplicationLayeredScenePresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(profileKind),
                DRAVOLIOWindowPresentationOptions.UserPreferences(persistenceKey))
        End Function

        Friend Function Apply(ByVal profileKind As DRAVOLIOWindowPresentationProfileKind) As DRAVOLIOApplicationLayeredScenePresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(profileKind),
                DRAVOLIOWindowPresentationOptions.OneShot(DRAVOLIOWindowStartupPlacement.CenterOnScreen))
        End Function

        ''' <summary>
        ''' Lets the caller choose where a one-shot apply places the window, instead of centring it
        ''' on screen.
        ''' </summary>
        Friend Function Apply(
            ByVal profileKind As DRAVOLIOWindowPresentationProfileKind,
            ByVal startupPlacement As DRAVOLIOWindowStartupPlacement
        ) As DRAVOLIOApplicationLayeredScenePresentation
            Return Me.ApplyCore(
                DRAVOLIOWindowPresentationProfile.FromKind(profileKind),
                DRAVOLIOWindowPresentationOptions.OneShot(startupPlacement))
        End Function

        ''' <summary>
        ''' Order matters here. The profile must be final before planning, the plan is applied to
        ''' the form before the fields change, and the saving handlers are wired only after the
        ''' fields hold the options those handlers will read.
        ''' </summary>
        Friend Function ApplyCore(
            ByVal profile As DRAVOLIOWindowPresentationProfile,
            Optional ByVal options As DRAVOLIOWindowPresentationOptions = Nothing
        ) As DRAVOLIOApplicationLayeredScenePresentation
            Me.ThrowIfDisposed()

            Dim targetProfile As DRAVOLIOWindowPresentationProfile = DRAVOLIOWindowPresentationProfile.Normalize(profile)
            ' Options are normalized against the chosen profile, so they must be normalized again
            ' whenever the profile changes further down.
            Dim targetOptions As DRAVOLIOWindowPresentationOptions = DRAVOLIOWindowPresentationOptions.Normalize(options, targetProfile)
            Dim savedState As DRAVOLIOWindowPresentationState = Nothing
            Dim plan As DRAVOLIOWindowPresentationState

            ' Stored state is looked up only when restoring is requested and the key is not blank.
            ' Otherwise savedState stays Nothing and the planner works from the profile and
            ' options alone.
            If targetOptions.RestoreUserChoice AndAlso Not String.IsNullOrWhiteSpace(targetOptions.PersistenceKey) Then
                savedState = DRAVOLIOWindowPresentationStore.Load(targetOptions.PersistenceKey)

                ' A stored profile kind overrides the requested one only when RestoreProfileChoice
                ' is set and a state was found. Either way, the loaded state is still handed to
                ' the planner.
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

            ' Recorded after ApplyPlan, so SaveCurrent captures the profile that was actually
            ' applied.
            Me._currentProfile = targetProfile
            Me._currentOptions = targetOptions

            ' Options without saving, or with a blank key, unhook any handlers left by an earlier
            ' apply. After that, later resizes and closes stop overwriting the stored state.
            If targetOptions.SaveUserChoice AndAlso
               Not String.IsNullOrWhiteSpace(targetOptions.PersistenceKey) Then
                AttachEvents()
            Else
                DetachEvents()
            End If

            ' The runtime size profile is switched before the refresh, so the invalidated layout
            ' is computed with it.
            If targetOptions.ApplySizeProfile Then
                ZenleNor.Layout.DRAVOLIORuntimeSizeProfileService.TryUse(
                    targetOptions.SizeProfileKind)
            End If

            Me.RefreshLayeredScene()

            Return Me
        End Function

        ''' <summary>
        ''' The explicitly chosen profile must win, so RestoreProfileChoice is turned off before
        ''' applying. The result is then saved at once instead of waiting for a resize or a close.
        ''' </summary>
        Friend Function ApplyAndSave(
            ByVal profileKind As DRAVOLIOWindowPresentationProfileKind,
            ByVal persistenceKey As String
        ) As DRAVOLIOApplicationLayeredScenePresentation
            Dim options As DRAVOLIOWindowPresentationOptions =
                DRAVOLIOWindowPresentationOptions.UserPreferences(persistenceKey)

            options.RestoreProfileChoice = False

            Me.ApplyCore(DRAVOLIOWindowPresentationProfile.FromKind(profileKind), options)
            Me.SaveCurrent(persistenceKey)

            Return Me
        End Function

        ''' <summary>
        ''' Returns False before any apply has completed, or when the current options carry a blank
        ''' key. Otherwise it delegates to the keyed overload.
        ''' </summary>
        Friend Function SaveCurrent() As Boolean
            Me.ThrowIfDisposed()

            If Me._currentOptions Is Nothing OrElse
               String.IsNullOrWhiteSpace(Me._currentOptions.PersistenceKey) Then
                Return False
            End If

            Return Me.SaveCurrent(Me._currentOptions.PersistenceKey)
        End Function

        ''' <summary>
        ''' Captures the owner's present bounds and state together with CurrentProfile, then returns
        ''' whatever the store reports. A blank key saves nothing and returns False.
        ''' </summary>
        Friend Function SaveCurrent(ByVal persistenceKey As String) As Boolean
            Me.ThrowIfDisposed()

            If String.IsNullOrWhiteSpace(persistenceKey) Then Return False

            Dim state As DRAVOLIOWindowPresentationState =
                DRAVOLIOWindowPresentationPlanner.Capture(Me._owner, Me.CurrentProfile)

            Return DRAVOLIOWindowPresentationStore.Save(persistenceKey, state)
        End Function

        ''' <summary>
        ''' A plan of Nothing leaves the window untouched.
        ''' </summary>
        Private Sub ApplyPlan(ByVal plan As DRAVOLIOWindowPresentationState)
            If plan Is Nothing Then Return

            ' The window is put into Normal first, so the new Bounds are set on a normal window
            ' rather than on a maximized or minimized one.
            Dim previousState As FormWindowState = Me._owner.WindowState

            If previousState <> FormWindowState.Normal Then
                Me._owner.WindowState = FormWindowState.Normal
            End If

            ' A zero or negative width or height means the plan carries no bounds. In that case
            ' position, size and MinimumSize are all left as they were.
            If plan.Bounds.Width > 0 AndAlso plan.Bounds.Height > 0 Then
                ' A Manual start position makes the form keep the Location it was given when first
                ' shown, so the planned location is not replaced.
                Me._owner.StartPosition = FormStartPosition.Manual
                Me._owner.Bounds = plan.Bounds
                ' MinimumSize is set from the visible-size tokens only when bounds are applied.
                Me._owner.MinimumSize = New Size(DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleWidth, DRAVOLIOWindowPresentationSizeTokens.MinimumVisibleHeight)
            End If

            ' Only a maximized plan maximizes the window; otherwise it ends up Normal. For
            ' example, a minimized window with a non-maximized plan was already restored by the
            ' first step and skips the ElseIf.
            If plan.WindowState = FormWindowState.Maximized Then
                Me._owner.WindowState = FormWindowState.Maximized
            ElseIf previousState <> FormWindowState.Minimized Then
                Me._owner.WindowState = FormWindowState.Normal
            End If
        End Sub

        ''' <summary>
        ''' The flag makes repeated applies idempotent. Without it, each apply would add another
        ''' copy of every handler, and each event would then save several times.
        ''' </summary>
        Private Sub AttachEvents()
            If Me._eventsAttached Then Return

            AddHandler Me._owner.FormClosing, AddressOf OwnerForm_FormClosing
            AddHandler Me._owner.ResizeEnd, AddressOf OwnerForm_ResizeEnd
            AddHandler Me._owner.Disposed, AddressOf OwnerForm_Disposed

            Me._eventsAttached = True
        End Sub

        ''' <summary>
        ''' RemoveHandler with AddressOf builds an equal delegate, so it removes exactly the
        ''' handlers that AttachEvents added.
        ''' </summary>
        Private Sub DetachEvents()
            If Not Me._eventsAttached Then Return

            RemoveHandler Me._owner.FormClosing, AddressOf OwnerForm_FormClosing
            RemoveHandler Me._owner.ResizeEnd, AddressOf OwnerForm_ResizeEnd
            RemoveHandler Me._owner.Disposed, AddressOf OwnerForm_Disposed

            Me._eventsAttached = False
        End Sub

        ''' <summary>
        ''' Saves under the key of the options current when the form closes, not the key in effect
        ''' when the handler was attached.
        ''' </summary>
        Private Sub OwnerForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
            Me.SaveCurrent()
        End Sub

        Private Sub OwnerForm_ResizeEnd(ByVal sender As Object, ByVal e As EventArgs)
            Me.SaveCurrent()
        End Sub

        ''' <summary>
        ''' Disposing the form disposes this object, which unhooks the handlers from that form.
        ''' </summary>
        Private Sub OwnerForm_Disposed(ByVal sender As Object, ByVal e As EventArgs)
            Me.Dispose()
        End Sub

        ''' <summary>
        ''' A failing callback is recorded as diagnostic only, so ApplyCore still returns normally
        ''' after the window has already been changed.
        ''' </summary>
        Private Sub RefreshLayeredScene()
            Try
                If Me._invalidateLayout IsNot Nothing Then
                    Me._invalidateLayout()
                End If

            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "Application.LayeredScene.Presentation.Refresh",
                    ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)

            End Try
        End Sub

        Private Sub ThrowIfDisposed()
            If Me._disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationLayeredScenePresentation))
            End If
        End Sub

        ''' <summary>
        ''' Idempotent; it only detaches the handlers and does not dispose the owner form.
        ''' Afterwards every apply or save throws ObjectDisposedException.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Me._disposed Then Return

            Me._disposed = True
            Me.DetachEvents()
        End Sub

    End Class

End Namespace
