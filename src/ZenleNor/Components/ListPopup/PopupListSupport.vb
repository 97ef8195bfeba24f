' Places, hosts and lays out component drop-down lists. DropDownPositionPolicy.Calculate turns an
' anchor rectangle and a popup size into snapped physical bounds inside a surface reported by a
' provider callback. When no usable surface is reported, it falls back to an envelope around the
' anchor and the popup. DropDownService tracks one drop-down: ShowOwned closes whatever it tracks,
' asks the float runtime (or injected delegates) to show the content at those bounds, and records
' owner, content and handle for CloseAny or CloseIfOwnedBy. ListPopupLayout is pure geometry:
' Build derives card, row, item and scrollbar rectangles and row counts from surface size, dpi and
' item count. EstimatePreferredHeightPx repeats the same padding math to size the host before
' layout, while HitTestRow and GetRowRect map between rows and pixels using a Metrics value from
' Build.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.General
Imports ZenleNor.Values
Imports SkiaSharp

'-------------------------------------------------------------------------
'OWNERSHIP BOUNDARY
'   Shared ListPopup float/presentation infrastructure.
'-------------------------------------------------------------------------
Namespace ZenleNor.Components.ListPopup

    ''' <summary>
    ''' PlatformFoundation/FloatRuntime presentation geometry resolver for component drop-down lists.
    ''' Resolves the presentation surface and places the popup next to its anchor
    ''' inside that surface.
    ''' </summary>
    Friend NotInheritable Class DropDownPositionPolicy

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Resolves the float presentation surface and then computes the physical popup
        ''' bounds inside it. Without a usable surface, an envelope around the anchor and
        ''' the popup is used instead.
        ''' </summary>
        Friend Shared Function Calculate(anchor As SKRect,
                                         overlaySize As SKSize,
                                         dpi As Single,
                                         gapPx As Single,
                                         surfaceSizeProvider As Func(Of SKSizeI)) As SKRect

            ' dpi goes through PixelSnap.SafeDpi. Popup sides that are non-finite or below 1
            ' become 1, and a non-finite or negative gap becomes 0, so the placement arithmetic
            ' never sees NaN or infinity.
            dpi = PixelSnap.SafeDpi(dpi)
            If Single.IsNaN(overlaySize.Width) OrElse Single.IsInfinity(overlaySize.Width) OrElse overlaySize.Width < 1.0F Then overlaySize.Width = 1.0F
            If Single.IsNaN(overlaySize.Height) OrElse Single.IsInfinity(overlaySize.Height) OrElse overlaySize.Height < 1.0F Then overlaySize.Height = 1.0F
            If Single.IsNaN(gapPx) OrElse Single.IsInfinity(gapPx) OrElse gapPx < 0.0F Then gapPx = 0.0F

            ' A zero width or height means "no usable surface" for the rest of the method, and
            ' every rejection or failure path below resets both values to 0.
            Dim surfaceW As Integer = 0
            Dim surfaceH As Integer = 0
            If surfaceSizeProvider IsNot Nothing Then
                Try
                    Dim s = surfaceSizeProvider.Invoke()
                    surfaceW = s.Width
                    surfaceH = s.Height

                    'Candidate APIs may report logical dip dimensions.
                    If surfaceW > 0 AndAlso surfaceH > 0 Then
                        ' Provider sizes smaller than the anchor's far corner are read as dips
                        ' and scaled by dpi. Both sides are scaled when either looks too
                        ' small. Example: anchor right 1500, reported width 1280, dpi 1.5 gives
                        ' 1920 px.
                        Dim looksLikeDip = surfaceW < CInt(Math.Ceiling(anchor.Right)) OrElse
                                           surfaceH < CInt(Math.Ceiling(anchor.Bottom))
                        If looksLikeDip Then
                            surfaceW = CInt(Math.Round(surfaceW * dpi))
                            surfaceH = CInt(Math.Round(surfaceH * dpi))
                        End If
                        ' This check runs after any dip scaling, so a surface under 64 px on
                        ' either side is discarded and the fallback envelope is used.
                        If surfaceW < 64 OrElse surfaceH < 64 Then
                            surfaceW = 0
                            surfaceH = 0
                        End If
                    End If
                Catch ex As Exception
                    ' A throwing provider is reported to the silencer and treated as having no
                    ' surface, so popup placement still completes.
                    DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DropDownPositionPolicy.SurfaceSizeProvider")
                    surfaceW = 0
                    surfaceH = 0
                End Try
            End If

            ' The host rectangle always starts at 0,0, so the anchor must be in the same surface
            ' pixel coordinates.
            Dim hostBounds As SKRect
            If surfaceW > 0 AndAlso surfaceH > 0 Then
                hostBounds = New SKRect(0, 0, CSng(surfaceW), CSng(surfaceH))
            Else
                ' Example: anchor right 300, bottom 530, popup 200x300, gap 4 gives a host of
                ' 508x838. The space left below the popup then equals gapPx, which is never
                ' negative, so the below branch in CalculatePopupBounds is taken.
                hostBounds = New SKRect(0, 0, anchor.Right + overlaySize.Width + gapPx * 2.0F,
                                               anchor.Bottom + overlaySize.Height + gapPx * 2.0F)
            End If

            ' Snapping is applied once, to the final rectangle, rather than to the intermediate
            ' host or anchor values.
            Return PixelSnap.SnapRectHalf(CalculatePopupBounds(
                anchor,
                overlaySize,
                hostBounds,
                gapPx))
        End Function

        ''' <summary>
        ''' Keeps the popup's left edge on the anchor's left edge and opens it below the anchor when
        ''' possible. It then clamps the result into hostBounds. The size is clamped first so that
        ''' the position clamps have room to work.
        ''' </summary>
        Private Shared Function CalculatePopupBounds(anchor As SKRect,
                                                     popupSize As SKSize,
                                                     hostBounds As SKRect,
                                                     gapPx As Single) As SKRect
            Dim popupW As Single = Math.Max(1.0F, popupSize.Width)
            Dim popupH As Single = Math.Max(1.0F, popupSize.Height)

            Dim effectiveHostW As Single = Math.Max(1.0F, hostBounds.Width)
            Dim effectiveHostH As Single = Math.Max(1.0F, hostBounds.Height)

            ' A popup larger than the host is shrunk to the host size instead of being allowed to
            ' overflow it.
            If popupW > effectiveHostW Then popupW = effectiveHostW
            If popupH > effectiveHostH Then popupH = effectiveHostH

            ' Example: anchor left 1800, popup width 200, host right 1920 gives 2000 > 1920, so
            ' left moves to 1720.
            Dim left As Single = anchor.Left
            If left < hostBounds.Left Then left = hostBounds.Left
            If left + popupW > hostBounds.Right Then left = hostBounds.Right - popupW

            'Prefer below, then above when below lacks space and above has more room.
            Dim belowTop As Single = anchor.Bottom + gapPx
            Dim aboveTop As Single = anchor.Top - gapPx - popupH
            Dim availableBelow As Single = hostBounds.Bottom - (belowTop + popupH)
            Dim availableAbove As Single = aboveTop - hostBounds.Top
            ' Example: anchor top 500 and bottom 530, popup height 300, gap 4, host bottom 700.
            ' Below would end at 834, so availableBelow is -134. Above would start at 196, so
            ' availableAbove is 196. Since -134 is both negative and smaller, the popup opens
            ' above at top 196.
            Dim top As Single = If(availableBelow >= 0.0F OrElse availableBelow >= availableAbove, belowTop, aboveTop)
            ' These final clamps pull the chosen position back inside the host when neither side
            ' has enough room. The bottom clamp runs last, so it takes precedence.
            If top < hostBounds.Top Then top = hostBounds.Top
            If top + popupH > hostBounds.Bottom Then top = hostBounds.Bottom - popupH

            Return New SKRect(left, top, left + popupW, top + popupH)
        End Function

    End Class

End Namespace

Namespace ZenleNor.Components.ListPopup

    ''' <summary>
    ''' PlatformFoundation/FloatRuntime presentation contract for component-owned drop-down lists.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODropDownListFloatContract
        Implements IMASArchitecturalComponent
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' PlatformFoundation/FloatRuntime-owned lightweight float service for owner-hosted drop-down lists.
    ''' It tracks the owner and handle, but delegates actual open/render/close lifecycle
    ''' to the shared PlatformFoundation/FloatRuntime service.
    ''' 
    ''' Important: this service performs no timer/animation loop. Opening and closing
    ''' must remain deterministic so an owner such as DRAVOLIOComboBox can compact per-open
    ''' metrics and prevent open/close flicker.
    ''' </summary>
    Friend NotInheritable Class DropDownService

        ''' <summary>
        ''' From the runtime constructor these delegates wrap a DRAVOLIOFloatRuntime. From the test
        ''' constructor they are injected, so the rest of the class behaves the same against either.
        ''' </summary>
        Private ReadOnly _hasOwnedFloat As Func(Of ZenleNor.FloatRuntime.DRAVOLIOFloatHandle, Boolean)
        Private ReadOnly _closeOwnedFloat As Func(Of ZenleNor.FloatRuntime.DRAVOLIOFloatHandle, Boolean)
        Private ReadOnly _showFloat As Func(Of String, ZenleNor.FloatRuntime.IMASFloatContent, SKRect, ZenleNor.FloatRuntime.DRAVOLIOFloatHandle)
        '------------------------------ Management state --------------------------------
        Private _owner As Object = Nothing
        Private _ownerKey As String = String.Empty
        Private _content As ZenleNor.FloatRuntime.IMASFloatContent = Nothing
        Private _handle As ZenleNor.FloatRuntime.DRAVOLIOFloatHandle = Nothing
        ''' <summary>
        ''' This guard is true only while CloseAny is checking or closing a handle.
        ''' </summary>
        Private _closing As Boolean = False

        ''' <summary>
        ''' A blank floatKey is replaced by the default key. The lambdas capture runtime and
        ''' floatKey, so every request from this instance uses the same key.
        ''' </summary>
        Friend Sub New(runtime As ZenleNor.FloatRuntime.DRAVOLIOFloatRuntime, Optional floatKey As String = "DRAVOLIO.DropDownList")
            If runtime Is Nothing Then Throw New ArgumentNullException(NameOf(runtime))
            If String.IsNullOrWhiteSpace(floatKey) Then floatKey = "DRAVOLIO.DropDownList"

            ' Exceptions from IsOpen or Close are reported and turned into False, so CloseAny
            ' treats a failing runtime as "not open" or "not closed".
            _hasOwnedFloat = Function(h) As Boolean
                                 If h Is Nothing Then Return False
                                 Try
                                     Return runtime.IsOpen(h)
                                 Catch ex As Exception
                                     DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
                                     Return False
                                 End Try
                             End Function

            _closeOwnedFloat = Function(h) As Boolean
                                   If h Is Nothing Then Return False
                                   Try
                                       Return runtime.Close(h, ZenleNor.FloatRuntime.DRAVOLIOFloatCloseReason.Programmatic)
                                   Catch ex As Exception
                                       DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
                                       Return False
                                   End Try
                               End Function

            ' The same rectangle is sent as both the anchor and the initial bounds.
            ' CloseSameOwnerThenShow leaves it to the runtime to close an earlier float with the
            ' same owner key.
            _showFloat = Function(ownerKeyString, content, boundsPx) As ZenleNor.FloatRuntime.DRAVOLIOFloatHandle
                             Dim request = New ZenleNor.FloatRuntime.DRAVOLIOFloatRequest With
                             {
                                 .FloatKey = floatKey,
                                 .Content = content,
                                 .OwnerKey = ownerKeyString,
                                 .RequestedSlot = FloatRuntime.DRAVOLIOFloatSlot.Popup,
                                 .RequestedScope = FloatRuntime.DRAVOLIOFloatScope.Owner,
                                 .RequestedLayer = FloatRuntime.DRAVOLIOFloatLayerLevel.Interactive,
                                 .ShowPolicy = FloatRuntime.DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 .AnchorRectPx = boundsPx,
                                 .InitialBoundsPx = boundsPx,
                                 .RequestedPresentation = FloatRuntime.DRAVOLIOFloatPresentationProfiles.DropDownList()
                             }
                             Return runtime.Show(request)
                         End Function
        End Sub

        ''' <summary>
        ''' Unit-test seam for owner-lifecycle verification without a live float runtime
        ''' or form float host.
        ''' </summary>
        Friend Sub New(hasOwnedFloat As Func(Of FloatRuntime.DRAVOLIOFloatHandle, Boolean),
                                closeOwnedFloat As Func(Of FloatRuntime.DRAVOLIOFloatHandle, Boolean),
                                showFloat As Func(Of String, FloatRuntime.IMASFloatContent, SKRect, FloatRuntime.DRAVOLIOFloatHandle))
            ' Delegates passed as Nothing become harmless defaults. With the defaults, CloseAny
            ' never reaches a close call, and ShowOwned records a Nothing handle.
            _hasOwnedFloat = If(hasOwnedFloat, Function(h) False)
            _closeOwnedFloat = If(closeOwnedFloat, Function(h) False)
            _showFloat = If(showFloat, Function(ownerKeyString, content, boundsPx) CType(Nothing, FloatRuntime.DRAVOLIOFloatHandle))
        End Sub

        ''' <summary>
        ''' This is Nothing before any show, after CloseAny, and whenever the show delegate returned
        ''' Nothing.
        ''' </summary>
        Friend ReadOnly Property CurrentHandle As ZenleNor.FloatRuntime.DRAVOLIOFloatHandle
            Get
                Return _handle
            End Get
        End Property

        Friend ReadOnly Property CurrentContent As ZenleNor.FloatRuntime.IMASFloatContent
            Get
                Return _content
            End Get
        End Property

        ''' <summary>
        ''' Closes the active drop-down tracked by this service.
        ''' Owner, key, content and handle are cleared first; the float is closed only when
        ''' the runtime still reports it open. The _closing guard prevents re-entrant closes
        ''' while that close is in progress.
        ''' </summary>
        Friend Sub CloseAny()
            ' A nested call during a close in progress returns at once. The outer call has already
            ' cleared the tracked state.
            If _closing Then Return

            Dim oldHandle = _handle
            _owner = Nothing
            _ownerKey = String.Empty
            _content = Nothing
            _handle = Nothing

            ' Without a handle there is nothing to close, but the owner and content have still
            ' been cleared above.
            If oldHandle Is Nothing Then Return

            _closing = True
            Try

                Dim isOpen As Boolean = False
                Try
                    isOpen = _hasOwnedFloat(oldHandle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
                    isOpen = False
                End Try

                ' A handle the runtime no longer reports as open is not closed again.
                If Not isOpen Then Return

                '---------------- But this part will remove float if it is open for being clean up --------------
                Try
                    _closeOwnedFloat(oldHandle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
                End Try

            Finally
                ' This runs on every exit from the Try, including the early Return above, so the
                ' guard cannot stay set.
                _closing = False
            End Try
        End Sub

        Friend Sub CloseIfOwnedBy(ownerKey As Object)
            ' Only the same object instance matches. An equal string held in a different instance,
            ' or a Nothing key, never closes the float. A float shown with a Nothing owner is
            ' stored under this service itself and is closed only by CloseAny.
            If ownerKey IsNot Nothing AndAlso _owner IsNot Nothing AndAlso ReferenceEquals(_owner, ownerKey) Then
                CloseAny()
            End If
        End Sub

        Friend Sub ShowOwned(ownerKey As Object, content As ZenleNor.FloatRuntime.IMASFloatContent, boundsPx As SKRect)
            ' Degenerate bounds or missing content return without closing the float that is
            ' currently tracked.
            If boundsPx.Width <= 1.0F OrElse boundsPx.Height <= 1.0F Then Return
            If content Is Nothing Then Return

            If ownerKey Is Nothing Then
                ownerKey = Me
            End If

            ' The previous drop-down is closed before the new one is shown, whoever owns it.
            CloseAny()

            ' The string key is derived before the show call, so the runtime and _ownerKey receive
            ' the same value.
            Dim ownerKeyString = BuildOwnerKey(ownerKey)
            Try
                Dim handle As ZenleNor.FloatRuntime.DRAVOLIOFloatHandle = _showFloat(ownerKeyString, content, boundsPx)

                ' State is recorded only after the show delegate returns, so a throwing show never
                ' leaves a half-set owner.
                _owner = ownerKey
                _ownerKey = ownerKeyString
                _content = content
                _handle = handle
            Catch ex As Exception
                ' The exception is reported and the state is cleared, then the exception is
                ' rethrown to the caller.
                DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing)
                _owner = Nothing
                _ownerKey = String.Empty
                _content = Nothing
                _handle = Nothing
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' A non-blank string key is used verbatim. Any other object becomes its type name plus its
        ''' identity hash, for example "Some.Type@1234". A whitespace-only string therefore becomes
        ''' "System.String@" plus that hash.
        ''' </summary>
        Private Shared Function BuildOwnerKey(ownerKey As Object) As String
            If ownerKey Is Nothing Then Return "DRAVOLIO.DropDownList.Owner.Null"

            Dim asString = TryCast(ownerKey, String)
            If Not String.IsNullOrWhiteSpace(asString) Then Return asString

            ' FullName can be Nothing for some types, so the short Name is used instead.
            Dim typeName = ownerKey.GetType().FullName
            If String.IsNullOrWhiteSpace(typeName) Then typeName = ownerKey.GetType().Name
            Dim hash = RuntimeHelpers.GetHashCode(ownerKey)
            Return String.Format(CultureInfo.InvariantCulture, "{0}@{1}", typeName, hash)
        End Function

    End Class

End Namespace

Namespace ZenleNor.Components.ListPopup

    ''' <summary>
    ''' Shared list-popup layout engine used by all component-owned drop-down lists.
    ''' It converts ListPopup metrics into physical pixel geometry for the common
    ''' card/list-row skeleton.
    ''' This class must stay deterministic and side-effect free: callers handle input,
    ''' hover, selected values, scroll request, animation, and invalidation.
    ''' </summary>
    Friend NotInheritable Class ListPopupLayout
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Every rectangle and length here is in physical pixels. Build fills the value, and
        ''' HitTestRow, GetRowRect and ClampScrollRow read it without changing it.
        ''' </summary>
        Friend Structure Metrics
            ''' <summary>Cached DPI used to convert dip tokens to physical pixels.</summary>
            Friend Dpi As Single
            ''' <summary>Total item count bound to the list.</summary>
            Friend TotalItems As Integer
            ''' <summary>Physical visible row count after DPI scaling and maximum-row limits.</summary>
            Friend VisibleRows As Integer
            ''' <summary>Largest legal scroll-row index.</summary>
            Friend MaxScroll As Integer
            ''' <summary>DPI-scaled outer margin around the card.</summary>
            Friend OuterPad As Single
            ''' <summary>DPI-scaled inner padding around the row area.</summary>
            Friend InnerPad As Single
            ''' <summary>DPI-scaled left inset applied to item hit/render rectangles.</summary>
            Friend ItemInset As Single
            ''' <summary>DPI-scaled row height.</summary>
            Friend RowH As Single
            ''' <summary>Card corner radius resolved through the shared architectural radius policy.</summary>
            Friend Radius As Single
            ''' <summary>Whole overlay card rectangle in physical pixels.</summary>
            Friend Card As SKRect
            ''' <summary>Inner card rectangle after outer/inner padding.</summary>
            Friend Inner As SKRect
            ''' <summary>Visible rows area in physical pixels.</summary>
            Friend RowsArea As SKRect
            ''' <summary>Clickable item viewport after optional scrollbar reservation.</summary>
            Friend ItemsArea As SKRect
            ''' <summary>Whether this layout reserves scrollbar space.</summary>
            Friend HasScroll As Boolean
            ''' <summary>Whole declared scrollbar track/hit lane.</summary>
            Friend ScrollTrack As SKRect
            ''' <summary>Preferred content height before host-window maximum-height clamp.</summary>
            Friend PreferredHeight As Single
        End Structure

        ''' <summary>
        ''' Builds current physical-pixel layout.
        ''' Callers pass the resolved component's architectural contract, which supplies
        ''' the card corner radius.
        ''' </summary>
        Friend Shared Function Build(contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract,
                                    surfaceW As Integer,
                                    surfaceH As Integer,
                                    dpi As Single,
                                    totalItems As Integer) As Metrics
            ' A contract is required, and it must pass AssertConsumable before its radius can be
            ' resolved.
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))
            contract.AssertConsumable()
            dpi = PixelSnap.SafeDpi(dpi)

            Dim m As New Metrics

            m.Dpi = dpi
            m.TotalItems = Math.Max(0, totalItems)

            ' Worked at dpi 1.5: both pads are 12, the scrollbar lane width is max(4, 6.6) = 6.6,
            ' the scroll gap is max(1, 1.68) = 1.68 and the scroll inset is max(1, 0.96) = 1.
            Dim outerDip = 8.0F * dpi
            Dim innerDip = 8.0F * dpi

            Dim rowH = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium) * dpi
            Dim scrollW = Math.Max(4.0F, innerDip * 0.55F)
            Dim scrollGap = Math.Max(1.0F, innerDip * 0.14F)
            Dim scrollInset = Math.Max(1.0F, innerDip * 0.08F)

            m.OuterPad = outerDip
            m.InnerPad = innerDip
            m.RowH = rowH
            m.ItemInset = 0
            ' Negative surface sizes become 0, and the card covers the whole surface starting at
            ' 0,0.
            Dim surfaceWidth As Single = Math.Max(0.0F, CSng(surfaceW))
            Dim surfaceHeight As Single = Math.Max(0.0F, CSng(surfaceH))
            m.Card = PixelSnap.SnapRectHalf(New SKRect(0, 0, surfaceWidth, surfaceHeight))

            ' The radius comes from the contract's policy for the card rectangle, then passes
            ' through PixelSnap.SafeRadius.
            Dim cardRadius = DRAVOLIORadiusResolver.ResolveSurfacePx(contract, m.Card, dpi)
            m.Radius = PixelSnap.SafeRadius(cardRadius)

            ' Inner keeps the card's width and trims only vertically. At dpi 1.5 it loses max(1,
            ' 3) = 3 at the top and max(1, 6.6) = 6.6 at the bottom, before snapping.
            m.Inner = m.Card
            m.Inner.Left = m.Card.Left
            m.Inner.Right = m.Card.Right
            m.Inner.Top += Math.Max(1.0F, outerDip * 0.25F)
            m.Inner.Bottom -= Math.Max(1.0F, outerDip * 0.55F)
            m.Inner = PixelSnap.SnapRectHalf(m.Inner)

            m.RowsArea = m.Inner
            ' At dpi 1.5 the compensation is min(4.5, 12) = 4.5. The rows then start a further
            ' max(6, 9) = 9 down and end 6.6 + 4.5 = 11.1 higher.
            Dim rowsRenderCompensation As Single = Math.Max(0.0F, 3.0F * dpi)
            rowsRenderCompensation = Math.Min(rowsRenderCompensation, innerDip)
            Dim listTopOffset As Single = Math.Max(6.0F, innerDip * 0.75F)
            Dim listBottomOffset As Single = Math.Max(0.0F, innerDip * 0.55F + rowsRenderCompensation)
            m.RowsArea.Top += listTopOffset
            m.RowsArea.Bottom -= listBottomOffset
            ' Rows are inset by the scrollbar lane width on the left, and by at least 2 px on the
            ' right, whether or not a scrollbar is shown.
            m.RowsArea.Left += scrollW
            m.RowsArea.Right -= Math.Max(2.0F, scrollW * 0.42F)

            Dim rowHSafe = Math.Max(1.0F, m.RowH)
            Dim avail = Math.Max(0.0F, m.RowsArea.Height)

            Dim visibleRowLimit = 9

            ' Example: 300 px available and 32 px rows gives floor(9.375) = 9 rows. The row count
            ' is at least 1, capped at 9, and then capped at TotalItems.
            Dim visibleRows = CInt(Math.Floor(avail / rowHSafe))
            visibleRows = Math.Max(1, visibleRows)

            If visibleRowLimit <= 0 Then visibleRowLimit = visibleRows
            visibleRows = Math.Min(visibleRows, visibleRowLimit)

            ' With no items, the row count stays at least 1, while MaxScroll below becomes 0.
            If m.TotalItems > 0 Then
                visibleRows = Math.Min(visibleRows, m.TotalItems)
            End If
            m.VisibleRows = visibleRows

            ' PreferredHeight keeps this card's top and bottom chrome but sizes the rows area to
            ' exactly VisibleRows rows.
            Dim desiredRowsAreaHeight As Single = CSng(m.VisibleRows) * rowHSafe
            Dim rowsTopChrome As Single = m.RowsArea.Top - m.Card.Top
            Dim rowsBottomChrome As Single = m.Card.Bottom - m.RowsArea.Bottom
            m.PreferredHeight = desiredRowsAreaHeight + rowsTopChrome + rowsBottomChrome
            ' Example: 20 items with 9 visible rows gives MaxScroll 11, which turns the scrollbar
            ' on. Any list that fits gives 0 and no scrollbar.
            m.MaxScroll = Math.Max(0, m.TotalItems - m.VisibleRows)
            m.HasScroll = (m.MaxScroll > 0)

            m.ItemsArea = m.RowsArea

            ' At dpi 1.5 the track is 15 px wide. Its right edge sits 10.5 + 1.68 px inside the
            ' rows area, and it spans the full rows-area height. Items stop 1 px left of the
            ' track.
            If m.HasScroll Then
                Dim scrollbarWDip = 10.0F
                Dim buttonHeightDip As Single = 7.0F
                Dim scrollbarW As Single = scrollbarWDip * dpi
                Dim scrollbarButtonH As Single = buttonHeightDip * dpi
                Dim trackRight As Single = m.RowsArea.Right - scrollbarButtonH - scrollGap
                Dim trackLeft As Single = trackRight - scrollbarW
                m.ScrollTrack = New SKRect(trackLeft, m.RowsArea.Top, trackRight, m.RowsArea.Bottom)
                ' Items keep a width of at least 10 px even when the track would overlap them.
                m.ItemsArea.Right = Math.Max(m.ItemsArea.Left + 10.0F, trackLeft - scrollInset)
            Else
                m.ScrollTrack = SKRect.Empty
            End If

            ' Snapping is left until the end, so the scrollbar and item edges are derived from
            ' unsnapped values.
            m.RowsArea = PixelSnap.SnapRectHalf(m.RowsArea)
            m.ItemsArea = PixelSnap.SnapRectHalf(m.ItemsArea)
            If Not m.ScrollTrack.IsEmpty Then
                m.ScrollTrack = PixelSnap.SnapRectHalf(m.ScrollTrack)
            End If

            Return m
        End Function

        ''' <summary>
        ''' Estimates the preferred host-window content height from the same padding and
        ''' row metrics used by Build. Callers own the final host-window clamp,
        ''' while this service owns the shared padding/row math.
        ''' </summary>
        Friend Shared Function EstimatePreferredHeightPx(dpi As Single,
                                                             totalItems As Integer,
                                                             maxHeightPx As Single) As Single
            ' This repeats Build's chrome and row math without a surface. The row count is simply
            ' min(total, 9), because no available height exists here to limit it.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim maxHeight As Single = Math.Max(1.0F, maxHeightPx)
            Dim minimumCardHeight As Single = Math.Max(1.0F, 80.0F * dpi)
            Dim total As Integer = Math.Max(0, totalItems)

            ' An empty list gets the minimum card height of 80 dip, capped at maxHeightPx.
            If total <= 0 Then
                Return Math.Min(maxHeight, minimumCardHeight)
            End If

            Dim visibleRows As Integer = total
            visibleRows = Math.Min(visibleRows, 9)
            visibleRows = Math.Max(1, visibleRows)

            Dim outerPad As Single = 8.0F * dpi
            Dim innerPad As Single = 8.0F * dpi
            Dim rowHeight As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium) * dpi

            Dim rowsRenderCompensation As Single = Math.Max(0.0F, 3.0F * dpi)
            rowsRenderCompensation = Math.Min(rowsRenderCompensation, innerPad)

            ' These sums equal Build's Inner trims plus its list offsets. At dpi 1.5 the top
            ' chrome is 3 + 9 = 12 and the bottom chrome is 6.6 + 11.1 = 17.7.
            Dim rowsTopChrome As Single = Math.Max(1.0F, outerPad * 0.25F) + Math.Max(6.0F, innerPad * 0.75F)
            Dim rowsBottomChrome As Single = Math.Max(1.0F, outerPad * 0.55F) + Math.Max(0.0F, innerPad * 0.55F + rowsRenderCompensation)

            Dim preferred As Single = CSng(visibleRows) * Math.Max(1.0F, rowHeight) +
                                      rowsTopChrome +
                                      rowsBottomChrome
            ' The minimum is applied first and the maximum last, so maxHeightPx wins when it is
            ' below the minimum card height.
            preferred = Math.Max(minimumCardHeight, preferred)
            preferred = Math.Min(maxHeight, preferred)

            Return PixelSnap.SnapHalf(preferred)
        End Function

        ''' <summary>
        ''' Estimates child-float content height while using an explicit metric DPI for
        ''' the shared card-chrome geometry. The child float may therefore receive an
        ''' anchor/owner DPI for local runtime snapping while preserving stable content
        ''' metrics across all visible widgets.
        ''' </summary>
        Friend Shared Function EstimatePreferredHeightPx(dpi As Single,
                                                             totalItems As Integer,
                                                             maxHeightPx As Single,
                                                             minHeightPx As Single,
                                                             metricDpi As Single) As Single
            ' This matches the overload above, except that the chrome and row sizes use metricDpi
            ' and the floor comes from minHeightPx instead of 80 dip.
            dpi = PixelSnap.SafeDpi(dpi)

            Dim resolvedMetricDpi As Single = PixelSnap.SafeDpi(metricDpi)
            Dim maxHeight As Single = Math.Max(1.0F, maxHeightPx)
            ' minHeightPx is raised to at least 1, and it is also the result for an empty list
            ' when it is below maxHeight.
            Dim minimumCardHeight As Single = Math.Max(1.0F, minHeightPx)
            Dim total As Integer = Math.Max(0, totalItems)

            If total <= 0 Then
                Return Math.Min(maxHeight, minimumCardHeight)
            End If

            Dim visibleRows As Integer = total
            visibleRows = Math.Min(visibleRows, 9)
            visibleRows = Math.Max(1, visibleRows)

            Dim outerPad As Single = 8.0F * resolvedMetricDpi
            Dim innerPad As Single = 8.0F * resolvedMetricDpi
            Dim rowHeight As Single = CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium) * resolvedMetricDpi

            Dim rowsRenderCompensation As Single = Math.Max(0.0F, 3.0F * resolvedMetricDpi)
            rowsRenderCompensation = Math.Min(rowsRenderCompensation, innerPad)

            Dim rowsTopChrome As Single = Math.Max(1.0F, outerPad * 0.25F) + Math.Max(6.0F, innerPad * 0.75F)
            Dim rowsBottomChrome As Single = Math.Max(1.0F, outerPad * 0.55F) + Math.Max(0.0F, innerPad * 0.55F + rowsRenderCompensation)

            Dim preferred As Single = CSng(visibleRows) * Math.Max(1.0F, rowHeight) +
                                      rowsTopChrome +
                                      rowsBottomChrome
            preferred = Math.Max(minimumCardHeight, preferred)
            preferred = Math.Min(maxHeight, preferred)

            Return PixelSnap.SnapHalf(preferred)
        End Function

        ''' <summary>
        ''' This returns 0 whenever the list cannot scroll. Otherwise it clamps the value to
        ''' 0..MaxScroll.
        ''' </summary>
        Friend Shared Function ClampScrollRow(scrollRow As Integer, m As Metrics) As Integer
            If m.MaxScroll <= 0 Then Return 0
            If scrollRow < 0 Then Return 0
            If scrollRow > m.MaxScroll Then Return m.MaxScroll
            Return scrollRow
        End Function

        Friend Shared Function HitTestRow(sx As Single,
                                          sy As Single,
                                          scrollRow As Integer,
                                          m As Metrics) As Integer
            ' Points outside ItemsArea, such as in the scrollbar lane or the padding, hit no row.
            If Not m.ItemsArea.Contains(sx, sy) Then Return -1

            Dim rowHSafe = Math.Max(1.0F, m.RowH)
            ' Example: ItemsArea top 12, row height 32, sy 80 gives local row floor(68 / 32) = 2.
            ' With scrollRow 5 that is item 7.
            Dim localRow = CInt(Math.Floor((sy - m.ItemsArea.Top) / rowHSafe))
            If localRow < 0 OrElse localRow >= m.VisibleRows Then Return -1

            ' The scroll row is clamped here, so an out-of-range caller value still maps onto a
            ' real item. Rows past TotalItems return -1.
            Dim itemIndex = ClampScrollRow(scrollRow, m) + localRow
            If itemIndex < 0 OrElse itemIndex >= m.TotalItems Then Return -1

            Return itemIndex
        End Function

        ''' <summary>
        ''' localRow is not range-checked, so callers pass 0 through VisibleRows - 1. Rows stack
        ''' from the top of ItemsArea at the safe row height.
        ''' </summary>
        Friend Shared Function GetRowRect(localRow As Integer, m As Metrics) As SKRect
            Dim rowHSafe = Math.Max(1.0F, m.RowH)
            Dim top = m.ItemsArea.Top + (localRow * rowHSafe)
            Dim r = New SKRect(m.ItemsArea.Left, top, m.ItemsArea.Right, top + rowHSafe)
            ' Build sets ItemInset to 0, so these lines only change the width when a caller
            ' supplies Metrics with a different inset.
            r.Left += m.ItemInset
            r.Right -= m.ItemInset
            Return PixelSnap.SnapRectHalf(r)
        End Function

    End Class

End Namespace
