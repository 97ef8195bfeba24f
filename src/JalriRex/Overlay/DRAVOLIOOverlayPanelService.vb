' Shows one panel at a time on an overlay. Show sizes and centers a group box inside the available
' bounds, lets the caller fill its content area, and adds right-aligned footer buttons for the
' visible actions. It then hands the group to the overlay service on a later UI tick. Show, Close
' and Dispose each increment a shared serial, so an install that is still queued finds a different
' serial and disposes its content instead of showing it. _isOpen is the logical state read by
' Show, Close, Dispose and the footer click handlers.
Option Strict On
Option Explicit On
Option Infer On

Imports System.IO
Imports System.Threading
Imports JalriRex.Components
Imports JalriRex.Controls
Imports JalriRex.Theming
Imports SkiaSharp

Namespace JalriRex.Overlay

Public NotInheritable Class DRAVOLIOOverlayPanelService
    Implements IDisposable

    ''' <summary>
    ''' Result of ResolveLayout. GroupBounds is the centered panel and OverlayBounds is that
    ''' rectangle grown by the visual pads. IsValid False makes Show stop without opening anything.
    ''' </summary>
    Private Structure PanelLayout
        Public GroupBounds As SKRect
        Public OverlayBounds As SKRect
        Public IsValid As Boolean
    End Structure

    Private ReadOnly _overlay As OverlayService
    Private ReadOnly _host As ThemeHost
    Private ReadOnly _invalidate As Action

    ''' <summary>
    ''' Logical open state. Close, Dispose or a failed deferred install reset it to False.
    ''' </summary>
    Private _isOpen As Boolean
    ''' <summary>
    ''' Incremented atomically by Show, Close and Dispose. A deferred install compares its captured
    ''' copy with the current value and drops its content when they differ.
    ''' </summary>
    Private _openSerial As Integer
    Private _disposed As Boolean

    Public Sub New(overlay As OverlayService, host As ThemeHost, invalidate As Action)
        If overlay Is Nothing Then Throw New ArgumentNullException(NameOf(overlay))
        If host Is Nothing Then Throw New ArgumentNullException(NameOf(host))

        _overlay = overlay
        _host = host
        ' A Nothing callback is replaced by an empty lambda, so RequestInvalidate can always call
        ' _invalidate without a null check.
        _invalidate = If(invalidate, Sub()
                                     End Sub)
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _isOpen
        End Get
    End Property

    ''' <summary>
    ''' When the available bounds are unusable, Show returns without closing a current panel.
    ''' Otherwise it closes any current panel without a completion callback, builds all content
    ''' synchronously, and defers only the overlay install.
    ''' </summary>
    Public Sub Show(options As DRAVOLIOOverlayPanelOptions)
        ThrowIfDisposed()

        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        If Not IsUsableBounds(options.AvailableBoundsLogical) Then Exit Sub

        ' Close runs before the layout is resolved, so an invalid layout still leaves no panel
        ' open. It also advances the serial, which cancels any install queued by an earlier Show.
        Close()

        Dim layout = ResolveLayout(options)
        If Not layout.IsValid Then Exit Sub

        Dim content As New BlockingControlsOverlayContent(_host, _invalidate)
        Dim groupBox = CreateGroup(options, layout.GroupBounds)

        ' The content area is computed before ContentBuilder runs, so the builder gets only the
        ' space left after the footer band is reserved. The same rectangle later positions the
        ' footer buttons beneath it.
        Dim contentArea = ResolveContentArea(groupBox, options)
        If options.ContentBuilder IsNot Nothing Then
            options.ContentBuilder(groupBox, contentArea)
        End If

        ' This is the same test ResolveContentArea used to reserve footer space, which keeps the
        ' reserved band and the actual buttons in step.
        If ShouldBuildFooter(options) Then
            AddFooterButtons(groupBox, options, contentArea)
        End If

        content.Add(groupBox)

        Dim openContent = content
        Dim openBounds = layout.OverlayBounds
        Dim openTransition = If(options.Transition, OverlayTransitionOptions.FadeScale())
        ' Copying into locals lets the queued lambda work on this call's content, bounds and
        ' transition even if Show runs again before the lambda executes. openSerial identifies
        ' this request.
        Dim openSerial = Interlocked.Increment(_openSerial)

        ' L'état logique est tout de suite "open".
        ' Le treeview / services voient donc déjà l'intention d'ouverture,
        ' même si l'installation effective est différée d'un tick UI.
        _isOpen = True
        RequestInvalidate()

        ' Without a SynchronizationContext this runs immediately; otherwise it runs on a later
        ' tick. The three checks drop the content if the service was disposed, if another Show,
        ' Close or Dispose happened in between, or if the panel was closed meanwhile.
        PostToUi(Sub()
                     If _disposed Then
                         SafeDisposeContent(openContent)
                         Exit Sub
                     End If

                     If openSerial <> _openSerial Then
                         SafeDisposeContent(openContent)
                         Exit Sub
                     End If

                     If Not _isOpen Then
                         SafeDisposeContent(openContent)
                         Exit Sub
                     End If

                     ' If the overlay throws, the open flag is rolled back and the content is
                     ' disposed, so no open state outlives a failed install.
                     Try
                         _overlay.ShowInteractiveOverlay(openContent,
                                                         openBounds,
                                                         openTransition)

                         _isOpen = True
                         RequestInvalidate()
                     Catch
                         _isOpen = False
                         SafeDisposeContent(openContent)
                         RequestInvalidate()
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' The serial is incremented even when nothing is open, so any Close cancels a queued install.
    ''' When the panel is open, completed receives result, or a Cancel result with no user state
    ''' when result is Nothing. When the panel is not open, completed is not called.
    ''' </summary>
    Public Sub Close(Optional result As DRAVOLIOOverlayPanelResult = Nothing,
                     Optional completed As Action(Of DRAVOLIOOverlayPanelResult) = Nothing)
        ThrowIfDisposed()

        ' Toute demande de fermeture invalide aussi les installations différées
        ' et les rappels multiples en attente.
        Interlocked.Increment(_openSerial)

        If Not _isOpen Then Exit Sub

        Try
            ' The HasInteractiveOverlay check covers a Close that arrives before the deferred
            ' install ran, when _isOpen is True but the overlay holds nothing yet. Overlay errors
            ' are ignored so the flag still gets cleared.
            If _overlay.HasInteractiveOverlay Then
                _overlay.CloseInteractiveOverlay()
            End If
        Catch
        End Try

        ' The flag is cleared before the callback, so a completed handler that reads IsOpen or
        ' calls Show sees the panel as closed.
        _isOpen = False

        Dim finalResult = If(result, DRAVOLIOOverlayPanelResult.Cancel(Nothing))
        Try
            completed?.Invoke(finalResult)
        Catch
        End Try

        RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Styling is copied straight from the options. A Nothing Name becomes empty and negative
    ''' paddings are raised to 0.
    ''' </summary>
    Private Shared Function CreateGroup(options As DRAVOLIOOverlayPanelOptions,
                                        bounds As SKRect) As DRAVOLIOGroupBox
        Return New DRAVOLIOGroupBox(options.Title) With {
            .Name = If(options.Name, String.Empty),
            .BoundsLogical = bounds,
            .SurfaceSource = options.SurfaceSource,
            .BorderRecipe = options.BorderRecipe,
            .BorderStrength = options.BorderStrength,
            .DrawPremiumBorder = options.DrawPremiumBorder,
            .DrawShadow = options.DrawShadow,
            .DrawSeparator = options.DrawSeparator,
            .TitleNotchEnabled = options.TitleNotchEnabled,
            .TitlePlateStrength = options.TitlePlateStrength,
            .TitleLift = options.TitleLift,
            .PaddingLeft = Math.Max(0.0F, options.PaddingLeft),
            .PaddingTop = Math.Max(0.0F, options.PaddingTop),
            .PaddingRight = Math.Max(0.0F, options.PaddingRight),
            .PaddingBottom = Math.Max(0.0F, options.PaddingBottom)
        }
    End Function

    Private Shared Function ResolveContentArea(group As DRAVOLIOGroupBox,
                                               options As DRAVOLIOOverlayPanelOptions) As SKRect
        ' Règle produit / layout :
        ' - le groupbox reste la feuille la plus interne du panel
        ' - le footer réserve sa hauteur uniquement si des boutons sont réellement affichés
        ' - sinon, le contenu récupère la totalité de la marge interne utile
        If group Is Nothing Then
            Return SKRect.Empty
        End If

        ' The area is measured from the group's content bounds, which already exclude padding, and
        ' the returned rectangle is anchored at 0,0. Example: 560x380 content bounds with
        ' FooterHeight 30 and ContentFooterGap 12 reserve 34 + 12 = 46, giving 0,0,560,334.
        Dim groupBounds = group.GetContentBoundsLogical()
        If Not IsUsableBounds(groupBounds) Then
            Return SKRect.Empty
        End If

        Dim contentWidth = groupBounds.Width
        Dim contentHeight = groupBounds.Height

        If ShouldBuildFooter(options) Then
            ' FooterHeight is raised to at least 34, the same floor AddFooterButtons uses, so the
            ' reserved band and the button height agree.
            contentHeight -= Math.Max(34.0F, options.FooterHeight)
            contentHeight -= Math.Max(0.0F, options.ContentFooterGap)
        End If

        ' A height of 1 or less returns Empty, and AddFooterButtons then skips the footer.
        If contentHeight <= 1.0F Then
            Return SKRect.Empty
        End If

        Return New SKRect(0.0F, 0.0F, contentWidth, contentHeight)
    End Function

    ''' <summary>
    ''' Returns True only when ShowFooter is set and at least one non-null action is visible. This
    ''' is the same visibility rule CollectVisibleActions applies.
    ''' </summary>
    Private Shared Function ShouldBuildFooter(options As DRAVOLIOOverlayPanelOptions) As Boolean
        If options Is Nothing OrElse Not options.ShowFooter Then Return False
        If options.Actions Is Nothing OrElse options.Actions.Count = 0 Then Return False

        For Each item In options.Actions
            If item IsNot Nothing AndAlso item.Visible Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Sub AddFooterButtons(group As DRAVOLIOGroupBox,
                             options As DRAVOLIOOverlayPanelOptions,
                             contentArea As SKRect)
        If group Is Nothing OrElse options Is Nothing OrElse Not IsUsableBounds(contentArea) Then
            Exit Sub
        End If

        Dim visibleActions = CollectVisibleActions(options.Actions)
        If visibleActions.Count = 0 Then Exit Sub

        ' Buttons are at least 160 wide and 34 high, right-aligned in one row without wrapping.
        ' Example: two actions, width 120 raised to 160, gap 8, content right 560 and bottom 334,
        ' ContentFooterGap 12: total 328, startLeft 232, buttons at 232-392 and 400-560, top 346,
        ' bottom 380.
        Dim footerHeight = Math.Max(34.0F, options.FooterHeight)
        Dim buttonWidth = Math.Max(160.0F, options.FooterButtonWidth)
        Dim gap = Math.Max(0.0F, options.FooterButtonGap)

        Dim totalWidth = (buttonWidth * visibleActions.Count) + (gap * Math.Max(0, visibleActions.Count - 1))
        ' When the row is wider than the content area, startLeft stops at 0 and the row runs past
        ' the right edge.
        Dim startLeft = Math.Max(0.0F, contentArea.Right - totalWidth)
        Dim footerTop = contentArea.Bottom + Math.Max(0.0F, options.ContentFooterGap)

        For i As Integer = 0 To visibleActions.Count - 1
            Dim actionItem = visibleActions(i)
            If actionItem Is Nothing Then Continue For

            Dim left = startLeft + (i * (buttonWidth + gap))
            Dim button = CreateFooterButton(actionItem, options)

            ' Le footer reste une simple suite de feuilles horizontales.
            group.AddChild(button, New SKRect(left,
                                              footerTop,
                                              left + buttonWidth,
                                              footerTop + footerHeight))
        Next
    End Sub

    ''' <summary>
    ''' The click handler captures actionItem and options, so each button reports its own CommandId
    ''' together with the UserState of the Show call that built it.
    ''' </summary>
    Private Function CreateFooterButton(actionItem As DRAVOLIOOverlayPanelAction,
                                    options As DRAVOLIOOverlayPanelOptions) As DRAVOLIOButton
        Dim button As New DRAVOLIOButton() With {
            .Name = BuildButtonName(actionItem)
        }

        button.Text = If(actionItem.Text, String.Empty)
        button.Intent = actionItem.Intent
        button.Personality = actionItem.Personality
        button.Enabled = actionItem.Enabled
        button.Visible = actionItem.Visible
        button.IsDefaultButton = actionItem.IsDefaultButton

        AddHandler button.Click, Sub(sender As Object, e As EventArgs)
                                     If _disposed Then Exit Sub
                                     ' Enabled is checked on the action itself, so a disabled
                                     ' action ignores clicks even if the button still raises them.
                                     If actionItem Is Nothing OrElse Not actionItem.Enabled Then Exit Sub

                                     ' Le contrat du panel est volontairement simple :
                                     ' - l'action footer crée un résultat logique explicite
                                     ' - le callback utilisateur est exécuté en priorité
                                     ' - la fermeture éventuelle utilise ensuite le même chemin que la croix / Escape
                                     Dim result = DRAVOLIOOverlayPanelResult.FromCommand(actionItem.CommandId, options.UserState)

                                     Try
                                         actionItem.Callback?.Invoke(result)
                                     Catch
                                     End Try

                                     ' With CloseOnClick, Completed is run by Close, and only if
                                     ' the panel is still open. Otherwise Completed runs here
                                     ' directly and the panel stays up, so one panel can report
                                     ' several results.
                                     If actionItem.CloseOnClick Then
                                         Close(result, options.Completed)
                                     Else
                                         Try
                                             options.Completed?.Invoke(result)
                                         Catch
                                         End Try
                                         RequestInvalidate()
                                     End If
                                 End Sub

        Return button
    End Function

    Private Shared Function CollectVisibleActions(actions As IList(Of DRAVOLIOOverlayPanelAction)) As List(Of DRAVOLIOOverlayPanelAction)
        Dim result As New List(Of DRAVOLIOOverlayPanelAction)()

        If actions Is Nothing Then Return result

        For Each item In actions
            If item IsNot Nothing AndAlso item.Visible Then
                result.Add(item)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Each side is the smaller of the max size and the ratio share of the bounds, with the ratio
    ''' kept between 0.1 and 1. Below the minimum, a side is raised to the minimum, capped at the
    ''' bounds size minus 36. Example: bounds 0,0,1000,800, MaxWidth 600, WidthRatio 0.8, MaxHeight
    ''' 500, HeightRatio 0.5, MinHeight 450: width 600; height 400, raised to min(764, 450) = 450;
    ''' group 200,175,800,625.
    ''' </summary>
    Private Shared Function ResolveLayout(options As DRAVOLIOOverlayPanelOptions) As PanelLayout
        Dim invalid As New PanelLayout() With {
            .GroupBounds = SKRect.Empty,
            .OverlayBounds = SKRect.Empty,
            .IsValid = False
        }

        If options Is Nothing Then Return invalid

        Dim bounds = options.AvailableBoundsLogical
        If Not IsUsableBounds(bounds) Then Return invalid

        Dim width = Math.Min(Math.Max(1.0F, options.MaxWidth),
                             bounds.Width * ClampRatio(options.WidthRatio, 0.1F, 1.0F))

        Dim height = Math.Min(Math.Max(1.0F, options.MaxHeight),
                              bounds.Height * ClampRatio(options.HeightRatio, 0.1F, 1.0F))

        If width < options.MinWidth Then width = Math.Min(bounds.Width - 36.0F, options.MinWidth)
        If height < options.MinHeight Then height = Math.Min(bounds.Height - 36.0F, options.MinHeight)

        If width <= 1.0F OrElse height <= 1.0F Then
            Return invalid
        End If

        Dim groupBounds As New SKRect(bounds.MidX - (width * 0.5F),
                                      bounds.MidY - (height * 0.5F),
                                      bounds.MidX + (width * 0.5F),
                                      bounds.MidY + (height * 0.5F))

        ' Le layout central ne décide pas d'un recentrage global différent :
        ' il fournit un point d'entrée unique alignable sur le host,
        ' puis l'enfant native groupbox réapplique sa position/contrainte.
        Dim sidePad = Math.Max(0.0F, options.VisualPad)
        Dim topPad = Math.Max(0.0F, options.TopVisualPad)

        ' The group grows by VisualPad on the left, right and bottom, and by TopVisualPad on top.
        ' With pads 12 and 20, the example above becomes 188,155,812,637.
        Dim overlayBounds As New SKRect(groupBounds.Left - sidePad,
                                        groupBounds.Top - topPad,
                                        groupBounds.Right + sidePad,
                                        groupBounds.Bottom + sidePad)

        Return New PanelLayout() With {
            .GroupBounds = groupBounds,
            .OverlayBounds = overlayBounds,
            .IsValid = True
        }
    End Function

    Private Shared Function ClampRatio(value As Single,
                                   minValue As Single,
                                   maxValue As Single) As Single
        ' NaN or infinite ratios fall back to the minimum instead of spreading into the layout.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return minValue
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function

    ''' <summary>
    ''' Rejects empty rectangles and any side of 1 or less. Show, ResolveLayout, ResolveContentArea
    ''' and AddFooterButtons all use this same check.
    ''' </summary>
    Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
        If bounds.IsEmpty Then Return False
        If bounds.Width <= 1.0F Then Return False
        If bounds.Height <= 1.0F Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The name comes from CommandId, then Text, then "Action". For example, "save as" becomes
    ''' "DRAVOLIOOverlayPanelButton_save_as". Actions with the same id get the same name.
    ''' </summary>
    Private Shared Function BuildButtonName(actionItem As DRAVOLIOOverlayPanelAction) As String
        Dim raw = If(actionItem?.CommandId, String.Empty).Trim()
        If raw.Length = 0 Then
            raw = If(actionItem?.Text, "Action").Trim()
        End If
        If raw.Length = 0 Then raw = "Action"

        ' Path.GetInvalidFileNameChars differs by platform, so space, dot, colon and both slashes
        ' are also replaced explicitly, which gives the same name on every platform.
        For Each c In Path.GetInvalidFileNameChars()
            raw = raw.Replace(c, "_"c)
        Next

        raw = raw.Replace(" "c, "_"c)
        raw = raw.Replace("."c, "_"c)
        raw = raw.Replace(":"c, "_"c)
        raw = raw.Replace("/"c, "_"c)
        raw = raw.Replace("\"c, "_"c)

        Return "DRAVOLIOOverlayPanelButton_" & raw
    End Function

    Private Shared Sub SafeDisposeContent(content As BlockingControlsOverlayContent)
        If content Is Nothing Then Exit Sub
        ' Content is disposed only if its type implements IDisposable, and errors during disposal
        ' are ignored.
        Dim disposable = TryCast(content, IDisposable)

        If disposable IsNot Nothing Then
            Try
                disposable.Dispose()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' With a SynchronizationContext, the action is posted and its exceptions are swallowed.
    ''' Without one, it runs inline during Show and this method catches nothing.
    ''' </summary>
    Private Shared Sub PostToUi(action As Action)
        If action Is Nothing Then Exit Sub

        Dim ctx = SynchronizationContext.Current
        If ctx IsNot Nothing Then
            ctx.Post(Sub()
                         Try
                             action()
                         Catch
                         End Try
                     End Sub, Nothing)
        Else
            action()
        End If
    End Sub

    ''' <summary>
    ''' Invalidate errors are swallowed so a failing callback cannot interrupt Show or Close
    ''' halfway.
    ''' </summary>
    Private Sub RequestInvalidate()
        Try
            _invalidate()
        Catch
        End Try
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(NameOf(DRAVOLIOOverlayPanelService))
        End If
    End Sub

    ''' <summary>
    ''' Cancel is subtle and not the default button. The Apply and OK factories below are primary
    ''' and default. All three close the panel on click.
    ''' </summary>
    Public Shared Function CreateStandardCancelAction(Optional text As String = "Cancel",
                                                      Optional commandId As String = "cancel") As DRAVOLIOOverlayPanelAction
        Return New DRAVOLIOOverlayPanelAction(text, commandId) With {
            .Intent = ButtonIntent.Subtle,
            .Personality = ButtonPersonality.DRAVOLIO,
            .Enabled = True,
            .Visible = True,
            .IsDefaultButton = False,
            .CloseOnClick = True
        }
    End Function

    Public Shared Function CreateStandardApplyAction(Optional text As String = "Apply",
                                                     Optional commandId As String = "apply") As DRAVOLIOOverlayPanelAction
        Return New DRAVOLIOOverlayPanelAction(text, commandId) With {
            .Intent = ButtonIntent.Primary,
            .Personality = ButtonPersonality.DRAVOLIO,
            .Enabled = True,
            .Visible = True,
            .IsDefaultButton = True,
            .CloseOnClick = True
        }
    End Function

    Public Shared Function CreateStandardOkAction(Optional text As String = "OK",
                                                  Optional commandId As String = "ok") As DRAVOLIOOverlayPanelAction
        Return New DRAVOLIOOverlayPanelAction(text, commandId) With {
            .Intent = ButtonIntent.Primary,
            .Personality = ButtonPersonality.DRAVOLIO,
            .Enabled = True,
            .Visible = True,
            .IsDefaultButton = True,
            .CloseOnClick = True
        }
    End Function

    ' Point de cleanup défensif :
    ' le service ne doit pas laisser un overlay vivant ou un open request tardif
    ' survivre à la destruction du panel / group
    Public Sub Dispose() Implements IDisposable.Dispose
        ' A repeated Dispose returns here, and Dispose never calls a completion callback. The
        ' serial increment makes any queued install see a mismatch.
        If _disposed Then Exit Sub

        Interlocked.Increment(_openSerial)

        Try
            If _isOpen AndAlso _overlay.HasInteractiveOverlay Then
                _overlay.CloseInteractiveOverlay()
            End If
        Catch
        End Try

        _isOpen = False
        ' The flag is set last, after the overlay is closed. From then on Show and Close throw
        ' ObjectDisposedException, while footer click handlers return quietly.
        _disposed = True
    End Sub

End Class

End Namespace
