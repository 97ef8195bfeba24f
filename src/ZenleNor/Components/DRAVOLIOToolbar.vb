' Implements a horizontal toolbar control that keeps an ordered list of entries, each pairing a
' hosted child control with an id, a kind, a sizing mode, an alignment and optional width bounds.
' Every Add method builds or accepts a control, wires button clicks to the single ButtonClicked
' event, and appends through AddControlInternal, which registers the child and requests a
' size-layout refresh. Intrinsic measurement sums the visible entries' widths for the owner's
' layout system. Each Render draws the surface first, then places children: left items from the
' start edge, right items from the end edge, and fill items sharing the width left between them.
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Architecture
Imports ZenleNor.General
Imports ZenleNor.Icons
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Components.DropDownMenu


Imports SkiaSharp

Imports System.ComponentModel


Namespace ZenleNor.Components

    Public Class DRAVOLIOToolbar
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once when the type is first used and shared by every toolbar instance.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = _
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToolbar))

        ''' <summary>
        ''' The constructor does no setup; every metric field starts from its token initializer and
        ''' the item list starts empty.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Shared Function Create() As DRAVOLIOToolbar
            Return New DRAVOLIOToolbar()
        End Function

#Region "Private State"

        ''' <summary>
        ''' One toolbar slot. Id is the lookup key for FindEntry and the value reported by
        ''' ButtonClicked. WidthDip is used only while Sizing is Fixed. MinWidthDip and MaxWidthDip
        ''' clamp only fill items during layout, and a value of 0 means no bound.
        ''' </summary>
        Private NotInheritable Class ToolbarEntry
            Friend Id As String = ""
            Friend Kind As DRAVOLIOToolbarItemKind = DRAVOLIOToolbarItemKind.Control
            Friend Control As DRAVOLIOControlBase
            Friend WidthDip As Single
            Friend Sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed
            Friend Alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left
            Friend MinWidthDip As Single = 0.0F
            Friend MaxWidthDip As Single = 0.0F
        End Class

        ''' <summary>
        ''' Insertion order here is the layout order inside each alignment bucket and the search
        ''' order for FindEntry and FindIdByControl, so the first entry with a given id wins.
        ''' </summary>
        Private ReadOnly _items As New List(Of ToolbarEntry)

        ''' <summary>
        ''' Scratch buckets kept as fields and cleared at the start of each ApplySmartLayout pass,
        ''' so no lists are allocated per frame.
        ''' </summary>
        Private ReadOnly _layoutLeftItems As New List(Of ToolbarEntry)
        Private ReadOnly _layoutRightItems As New List(Of ToolbarEntry)
        Private ReadOnly _layoutFillItems As New List(Of ToolbarEntry)

        ''' <summary>
        ''' BarRectPx and Slots are rewritten on every Render; they hold nothing meaningful before
        ''' the first frame.
        ''' </summary>
        Private _layout As DRAVOLIOToolbarLayout
        ''' <summary>
        ''' Captured on every Render; it is a copy of the plan the most recent frame used.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOToolbarLayoutPlan

        ''' <summary>
        ''' Metrics in device-independent units; the layout plan converts them to pixels at render
        ''' time. The Friend properties below clamp them, while ApplyCommandBarDefaultsInternal
        ''' overwrites them directly.
        ''' </summary>
        Private _horizontalPaddingDip As Single = Values.ToolbarTokens.HorizontalPadding
        Private _verticalInsetDip As Single = Values.ToolbarTokens.VerticalInset
        Private _gapDip As Single = Values.ToolbarTokens.Gap
        Private _itemHeightDip As Single = Values.ToolbarTokens.ItemHeight
        Private _defaultButtonWidthDip As Single = Values.ToolbarTokens.DefaultButtonWidth
        Private _defaultSeparatorWidthDip As Single = Values.ToolbarTokens.DefaultSeparatorWidth
        ''' <summary>
        ''' Stored already normalized by the SurfaceMaterial setter and handed to the surface
        ''' gateway on every Render.
        ''' </summary>
        Private _surfaceMaterialKey As String = "auto"

        ''' <summary>
        ''' Raised for clicks on every button the toolbar creates itself; controls passed to
        ''' AddControl are never wired to it.
        ''' </summary>
        Public Event ButtonClicked As EventHandler(Of DRAVOLIOToolbarButtonClickedEventArgs)

#End Region

#Region "Public API"

        ''' <summary>
        ''' Fluent form of the SurfaceMaterial setter, so normalization and the change check apply
        ''' the same way.
        ''' </summary>
        Public Overloads Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOToolbar
            SurfaceMaterial = materialKey
            Return Me
        End Function

        ''' <summary>
        ''' Compared case-insensitively after normalization, so changing only the letter case causes
        ''' no repaint. Only a repaint is requested, because the material does not affect measured
        ''' size.
        ''' </summary>
        Public Property SurfaceMaterial As String
            Get
                Return _surfaceMaterialKey
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(value)
                If Not String.Equals(_surfaceMaterialKey, normalized, StringComparison.OrdinalIgnoreCase) Then
                    _surfaceMaterialKey = normalized
                    InvalidateVisual()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Fluent wrapper that forwards the size intent to the base class; the intent feeds both
        ''' MeasureIntrinsicSize and the layout plan built in Render.
        ''' </summary>
        Public Overloads Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOToolbar
            SetSize(sizeIntent)
            Return Me
        End Function

#End Region

#Region "CommandBar-First Identity Facade"

        ''' <summary>
        ''' Canonical low-level Toolbar API for freeform tool registration using semantic tool intent.
        ''' Prefer DRAVOLIOCommandBar.RegisterTool for CommandBar-owned callers; Toolbar retains focused
        ''' utility ownership for cases where CommandBar is unnecessary.
        ''' </summary>
        Public Function AddCommand(
            commandId As String,
            text As String,
            Optional description As String = "",
            Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.None,
            Optional action As Action(Of DRAVOLIOButton) = Nothing,
            Optional intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default,
            Optional widthDip As Single = 0F,
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left
        ) As DRAVOLIOButton

            ' The id is trimmed before use, so " save " and "save" name the same command. A blank
            ' id throws, while a repeated id is not rejected: it appends a second entry that
            ' FindEntry and the Set methods never reach.
            Dim safeCommandId As String = NormalizeCommandBarId(commandId)
            If safeCommandId.Length = 0 Then Throw New ArgumentException("A command id is required.", NameOf(commandId))

            ' Creating and adding are separate steps so EnsureCommandButtonInternal can reuse
            ' ConfigureCommandButton on an existing button without adding it again.
            Dim button As DRAVOLIOButton = CreateCommandButton(safeCommandId, text, description, iconKind, action, intent)
            AddCommandButtonToToolbar(safeCommandId, button, text, iconKind, widthDip, alignment)

            Return button
        End Function

        ''' <summary>
        ''' Canonical low-level Toolbar API for freeform tool-attached menus using semantic DRAVOLIOMenu content.
        ''' Prefer DRAVOLIOCommandBar.RegisterToolMenu for CommandBar-owned callers; Toolbar retains focused
        ''' utility ownership for cases where CommandBar is unnecessary.
        ''' </summary>
        Public Function AddSplitCommand(
            commandId As String,
            text As String,
            configureMenu As Action(Of DRAVOLIODropDownMenuBuilder),
            Optional description As String = "",
            Optional primaryAction As Action(Of DRAVOLIOSplitButton) = Nothing,
            Optional intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default,
            Optional widthDip As Single = 0F,
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left
        ) As DRAVOLIOSplitButton

            ' Same id rules as AddCommand: trimmed, blank rejected, duplicates appended rather
            ' than merged.
            Dim safeCommandId As String = NormalizeCommandBarId(commandId)
            If safeCommandId.Length = 0 Then Throw New ArgumentException("A command id is required.", NameOf(commandId))

            ' The split button gets its own width range of 108 to 216 dip in
            ' AddSplitCommandButtonToToolbar, unlike the token range used for plain command
            ' buttons.
            Dim splitButton As DRAVOLIOSplitButton = CreateCommandSplitButton(safeCommandId, text, description, configureMenu, primaryAction, intent)
            AddSplitCommandButtonToToolbar(safeCommandId, splitButton, text, widthDip, alignment)

            Return splitButton
        End Function

        ''' <summary>
        ''' Writes the fields directly instead of going through the properties, so the setters' zero
        ''' clamp, item-height resolution and material normalization are skipped, and a refresh and
        ''' repaint are requested even when nothing changed.
        ''' </summary>
        Friend Function ApplyCommandBarDefaultsInternal() As DRAVOLIOToolbar
            Dim profile As DRAVOLIOCommandBarPremiumProfile = DRAVOLIOCommandBarPremiumProfile.CreateDefault()
            _horizontalPaddingDip = profile.HorizontalPaddingDip
            _verticalInsetDip = profile.VerticalInsetDip
            _gapDip = profile.GapDip
            _itemHeightDip = profile.ItemHeightDip
            _defaultButtonWidthDip = profile.IconButtonWidthDip
            _defaultSeparatorWidthDip = profile.SeparatorWidthDip
            _surfaceMaterialKey = profile.SurfaceMaterialKey
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.ApplyCommandBarDefaultsInternal")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' Idempotent registration. For an existing id it reconfigures the button in place and
        ''' keeps the entry's alignment and sizing. The width changes only when widthDip is
        ''' positive, with 72 as the floor. It returns Nothing for a blank id, or when the existing
        ''' entry's control is not a DRAVOLIOButton.
        ''' </summary>
        Friend Function EnsureCommandButtonInternal(
            commandId As String,
            text As String,
            Optional description As String = "",
            Optional iconKind As DRAVOLIOIconKind = DRAVOLIOIconKind.None,
            Optional action As Action(Of DRAVOLIOButton) = Nothing,
            Optional intent As DRAVOLIOButtonIntent = DRAVOLIOButtonIntent.Default,
            Optional widthDip As Single = 0F,
            Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left
        ) As DRAVOLIOButton

            Dim safeCommandId As String = NormalizeCommandBarId(commandId)
            If safeCommandId.Length = 0 Then Return Nothing

            Dim entry As ToolbarEntry = FindEntry(safeCommandId)
            If entry IsNot Nothing Then
                Dim existingButton As DRAVOLIOButton = TryCast(entry.Control, DRAVOLIOButton)
                If existingButton Is Nothing Then Return Nothing
                ConfigureCommandButton(existingButton, safeCommandId, text, description, iconKind, action, intent)
                If widthDip > 0.0F Then entry.WidthDip = Math.Max(widthDip, Values.ToolbarTokens.CommandButtonMinimumWidth)
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.EnsureCommandButtonInternal")
                InvalidateVisual()
                Return existingButton
            End If

            ' The id is already trimmed here; AddCommand trims it again, which leaves it
            ' unchanged.
            Return AddCommand(safeCommandId, text, description, iconKind, action, intent, widthDip, alignment)
        End Function

        ''' <summary>
        ''' True when any entry's id matches the trimmed id exactly with a case-sensitive
        ''' comparison. Separators and spacers added without an id are stored with an empty id, so a
        ''' blank commandId matches them.
        ''' </summary>
        Friend Function HasCommandItemInternal(commandId As String) As Boolean
            Return FindEntry(NormalizeCommandBarId(commandId)) IsNot Nothing
        End Function

        ''' <summary>
        ''' Builds a text button whose label falls back to the id when text is blank, then wires its
        ''' Click to OnInternalButtonClick; ClearItems removes that handler again.
        ''' </summary>
        Private Function CreateCommandButton(
            commandId As String,
            text As String,
            description As String,
            iconKind As DRAVOLIOIconKind,
            action As Action(Of DRAVOLIOButton),
            intent As DRAVOLIOButtonIntent
        ) As DRAVOLIOButton

            Dim button As New DRAVOLIOButton(ResolveCommandText(commandId, text)) With {
                .Name = SafeName(commandId)
            }
            ConfigureCommandButton(button, commandId, text, description, iconKind, action, intent)
            AddHandler button.Click, AddressOf OnInternalButtonClick
            Return button
        End Function

        ''' <summary>
        ''' Mirrors CreateCommandButton for split buttons; the Click handler wired here is the one
        ''' ClearItems detaches.
        ''' </summary>
        Private Function CreateCommandSplitButton(
            commandId As String,
            text As String,
            description As String,
            configureMenu As Action(Of DRAVOLIODropDownMenuBuilder),
            action As Action(Of DRAVOLIOSplitButton),
            intent As DRAVOLIOButtonIntent
        ) As DRAVOLIOSplitButton

            Dim splitButton As New DRAVOLIOSplitButton(ResolveCommandText(commandId, text)) With {
                .Name = SafeName(commandId)
            }
            ConfigureCommandSplitButton(splitButton, commandId, text, description, configureMenu, action, intent)
            AddHandler splitButton.Click, AddressOf OnInternalButtonClick
            Return splitButton
        End Function

        ''' <summary>
        ''' Used both for new buttons and when EnsureCommandButtonInternal reconfigures an existing
        ''' one. A Nothing action leaves any earlier command in place, and iconKind None clears an
        ''' existing icon. The preferred height is fixed at 34 dip whatever the toolbar's item
        ''' height.
        ''' </summary>
        Private Sub ConfigureCommandButton(
            button As DRAVOLIOButton,
            commandId As String,
            text As String,
            description As String,
            iconKind As DRAVOLIOIconKind,
            action As Action(Of DRAVOLIOButton),
            intent As DRAVOLIOButtonIntent
        )

            If button Is Nothing Then Return
            button.Text = ResolveCommandText(commandId, text)
            button.Tooltip = ResolveCommandTooltip(description, button.Text)
            button.Intent = intent
            button.Personality = DRAVOLIOButtonPersonality.DRAVOLIO
            button.WithMinSize(Values.ToolbarTokens.CommandButtonMinimumWidth, Values.ToolbarTokens.CommandButtonMinimumHeight)
            ' The preferred width is the text estimate, not the entry width; the toolbar places
            ' the button using entry.WidthDip, so the two can differ when an explicit widthDip was
            ' given.
            button.WithPreferredSize(ResolveCommandButtonWidthDip(button.Text, iconKind), 34.0F)
            If action IsNot Nothing Then button.Command = action
            ApplyCommandIcon(button, iconKind)
        End Sub

        ''' <summary>
        ''' For widthDip &gt; 0 only the minimum token is applied, so an explicit width above the
        ''' maximum is kept: layout clamps only fill items, and this entry is Fixed. Otherwise the
        ''' text estimate is used, which is already inside the token range.
        ''' </summary>
        Private Sub AddCommandButtonToToolbar(
            commandId As String,
            button As DRAVOLIOButton,
            text As String,
            iconKind As DRAVOLIOIconKind,
            widthDip As Single,
            alignment As DRAVOLIOToolbarItemAlignment
        )

            Dim itemWidth As Single = If(widthDip > 0.0F, Math.Max(widthDip, Values.ToolbarTokens.CommandButtonMinimumWidth), ResolveCommandButtonWidthDip(ResolveCommandText(commandId, text), iconKind))
            AddControlInternal(commandId, button, itemWidth, DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fixed, alignment, Values.ToolbarTokens.CommandButtonMinimumWidth, Values.ToolbarTokens.CommandButtonMaximumWidth)
        End Sub

        ''' <summary>
        ''' Unlike ConfigureCommandButton, no icon, personality or size hints are set here, and the
        ''' menu is rebuilt from configureMenu on each call.
        ''' </summary>
        Private Sub ConfigureCommandSplitButton(
            button As DRAVOLIOSplitButton,
            commandId As String,
            text As String,
            description As String,
            configureMenu As Action(Of DRAVOLIODropDownMenuBuilder),
            action As Action(Of DRAVOLIOSplitButton),
            intent As DRAVOLIOButtonIntent
        )

            If button Is Nothing Then Return
            button.Text = ResolveCommandText(commandId, text)
            button.Tooltip = ResolveCommandTooltip(description, button.Text)
            button.Intent = intent
            button.WithMenu(configureMenu)
            If action IsNot Nothing Then button.MainCommand = action
        End Sub

        ''' <summary>
        ''' Example: blank widthDip and a text estimate of 90 dip gives Min(216, Max(108, 90 + 36))
        ''' = 126; an estimate of 200 gives 236, capped at 216; an explicit widthDip of 50 becomes
        ''' Max(50, 108) = 108. The extra 36 dip is added on top of the plain button estimate.
        ''' </summary>
        Private Sub AddSplitCommandButtonToToolbar(
            commandId As String,
            button As DRAVOLIOSplitButton,
            text As String,
            widthDip As Single,
            alignment As DRAVOLIOToolbarItemAlignment
        )

            Dim itemWidth As Single = If(widthDip > 0.0F, Math.Max(widthDip, 108.0F), Math.Min(216.0F, Math.Max(108.0F, ResolveCommandButtonWidthDip(ResolveCommandText(commandId, text), DRAVOLIOIconKind.None) + 36.0F)))
            AddControlInternal(commandId, button, itemWidth, DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fixed, alignment, 108.0F, 216.0F)
        End Sub

        ''' <summary>
        ''' The icon is drawn lazily through a delegate that captures iconKind, so the painter runs
        ''' at the button's current bounds, dpi and color on every paint, always in the Outline
        ''' style.
        ''' </summary>
        Private Shared Sub ApplyCommandIcon(button As DRAVOLIOButton, iconKind As DRAVOLIOIconKind)
            If button Is Nothing Then Return
            If iconKind = DRAVOLIOIconKind.None Then
                button.ClearIcon()
                Return
            End If
            button.WithIconPlacement(DRAVOLIOButtonIconPlacement.Left)
            button.WithIcon(Sub(canvas As SKCanvas, bounds As SKRect, dpi As Single, color As SKColor) DRAVOLIOIconPainter.Draw(canvas, bounds, dpi, iconKind, color, DRAVOLIOIconStyle.Outline, Nothing), Nothing)
        End Sub

        ''' <summary>
        ''' Estimates width from the trimmed character count, not from measured glyphs: padding +
        ''' length × average character width + an icon reserve when an icon is present, then clamped
        ''' to the command-button minimum and maximum tokens. Example: "Save" with an icon gives
        ''' padding + 4 × average + reserve before clamping.
        ''' </summary>
        Private Shared Function ResolveCommandButtonWidthDip(text As String, iconKind As DRAVOLIOIconKind) As Single
            Dim safeText As String = If(text, String.Empty).Trim()
            Dim textWidth As Single = CSng(Math.Max(0, safeText.Length)) * Values.ToolbarTokens.CommandButtonAverageTextWidth
            Dim iconWidth As Single = If(iconKind = DRAVOLIOIconKind.None, 0.0F, Values.ToolbarTokens.CommandButtonIconReserveWidth)
            Dim paddingWidth As Single = Values.ToolbarTokens.CommandButtonHorizontalPadding
            Dim resolvedWidth As Single = paddingWidth + textWidth + iconWidth
            Return Math.Min(Values.ToolbarTokens.CommandButtonMaximumWidth, Math.Max(Values.ToolbarTokens.CommandButtonMinimumWidth, resolvedWidth))
        End Function

        ''' <summary>
        ''' Trimmed text wins; blank or Nothing text falls back to the trimmed id, so a button is
        ''' never left unlabeled while its id is non-blank.
        ''' </summary>
        Private Shared Function ResolveCommandText(commandId As String, text As String) As String
            Dim safeText As String = If(text, String.Empty).Trim()
            If safeText.Length > 0 Then Return safeText
            Return NormalizeCommandBarId(commandId)
        End Function

        ''' <summary>
        ''' The tooltip prefers the trimmed description and otherwise repeats the button text; both
        ''' blank yields an empty string.
        ''' </summary>
        Private Shared Function ResolveCommandTooltip(description As String, fallbackText As String) As String
            Dim safeDescription As String = If(description, String.Empty).Trim()
            If safeDescription.Length > 0 Then Return safeDescription
            Return If(fallbackText, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' The only normalization ids receive is trimming; case is kept, and FindEntry compares
        ''' ordinally.
        ''' </summary>
        Private Shared Function NormalizeCommandBarId(value As String) As String
            Return If(value, String.Empty).Trim()
        End Function

        ''' <summary>
        ''' Built from a fresh default profile each call, so it does not reflect any metric or
        ''' material later set on this instance.
        ''' </summary>
        Friend Function CreateCommandBarPremiumReadinessManifestInternal() As DRAVOLIOCommandBarPremiumReadinessManifest
            Return DRAVOLIOCommandBarPremiumReadinessManifest.CreateDefault(DRAVOLIOCommandBarPremiumProfile.CreateDefault())
        End Function

#End Region

#Region "Factories"

        ''' <summary>
        ''' Shared click handler for all toolbar-created buttons. The id is recovered by reference
        ''' lookup, so a sender that is not in the list, or not a control, is reported with an empty
        ''' id.
        ''' </summary>
        Private Sub OnInternalButtonClick(sender As Object, e As EventArgs)
            Dim ctrl As DRAVOLIOControlBase = TryCast(sender, DRAVOLIOControlBase)
            Dim id As String = FindIdByControl(ctrl)
            RaiseEvent ButtonClicked(Me, New DRAVOLIOToolbarButtonClickedEventArgs(id, ctrl))
        End Sub

        ''' <summary>
        ''' Linear, case-sensitive scan in insertion order. A Nothing id is treated as empty, which
        ''' matches the first entry added without an id.
        ''' </summary>
        Private Function FindEntry(id As String) As ToolbarEntry
            Dim safeId As String = If(id, String.Empty)

            For Each item In _items
                If item Is Nothing Then Continue For
                If String.Equals(item.Id, safeId, StringComparison.Ordinal) Then Return item
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Any tool kind not listed falls to None, which produces a glyph button with no icon
        ''' rather than an error.
        ''' </summary>
        Private Shared Function MapToolKindToIconKind(toolKind As DRAVOLIOToolbarToolKind) As DRAVOLIOIconKind
            Select Case toolKind
                Case DRAVOLIOToolbarToolKind.Back : Return DRAVOLIOIconKind.Back
                Case DRAVOLIOToolbarToolKind.Forward : Return DRAVOLIOIconKind.Forward
                Case DRAVOLIOToolbarToolKind.Up : Return DRAVOLIOIconKind.Up
                Case DRAVOLIOToolbarToolKind.Home : Return DRAVOLIOIconKind.Home
                Case DRAVOLIOToolbarToolKind.Refresh : Return DRAVOLIOIconKind.Refresh
                Case DRAVOLIOToolbarToolKind.StopAction : Return DRAVOLIOIconKind.Stopaction
                Case DRAVOLIOToolbarToolKind.Search : Return DRAVOLIOIconKind.Search
                Case DRAVOLIOToolbarToolKind.Filter : Return DRAVOLIOIconKind.Filter
                Case DRAVOLIOToolbarToolKind.Sort : Return DRAVOLIOIconKind.Sort
                Case DRAVOLIOToolbarToolKind.More : Return DRAVOLIOIconKind.More
                Case DRAVOLIOToolbarToolKind.Settings : Return DRAVOLIOIconKind.Settings
                Case DRAVOLIOToolbarToolKind.NewFolder : Return DRAVOLIOIconKind.NewFolder
                Case DRAVOLIOToolbarToolKind.OpenFolder : Return DRAVOLIOIconKind.OpenFolder
                Case DRAVOLIOToolbarToolKind.Save : Return DRAVOLIOIconKind.Save
                Case DRAVOLIOToolbarToolKind.SaveAs : Return DRAVOLIOIconKind.SaveAs
                Case DRAVOLIOToolbarToolKind.Upload : Return DRAVOLIOIconKind.Upload
                Case DRAVOLIOToolbarToolKind.Export : Return DRAVOLIOIconKind.Export
                Case DRAVOLIOToolbarToolKind.Edit : Return DRAVOLIOIconKind.Edit
                Case DRAVOLIOToolbarToolKind.Rename : Return DRAVOLIOIconKind.Rename
                Case DRAVOLIOToolbarToolKind.Delete : Return DRAVOLIOIconKind.Delete
                Case DRAVOLIOToolbarToolKind.Copy : Return DRAVOLIOIconKind.Copy
                Case DRAVOLIOToolbarToolKind.Cut : Return DRAVOLIOIconKind.Cut
                Case DRAVOLIOToolbarToolKind.Paste : Return DRAVOLIOIconKind.Paste
                Case DRAVOLIOToolbarToolKind.Check : Return DRAVOLIOIconKind.Check
                Case DRAVOLIOToolbarToolKind.Clear : Return DRAVOLIOIconKind.Clear
                Case DRAVOLIOToolbarToolKind.GridView : Return DRAVOLIOIconKind.GridView
                Case DRAVOLIOToolbarToolKind.ListView : Return DRAVOLIOIconKind.ListView
                Case DRAVOLIOToolbarToolKind.DetailsView : Return DRAVOLIOIconKind.DetailsView
                Case Else : Return DRAVOLIOIconKind.None
            End Select
        End Function

        ''' <summary>
        ''' Every Add path ends here. A Nothing control throws; negative widths and bounds become 0.
        ''' When a positive max is below the min, the min is lowered to it: min 120 with max 80
        ''' stores 80 for both. A Nothing id is stored as an empty string.
        ''' </summary>
        Private Sub AddControlInternal(id As String, control As DRAVOLIOControlBase, widthDip As Single, Optional kind As DRAVOLIOToolbarItemKind = DRAVOLIOToolbarItemKind.Control, Optional sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed, Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional minWidthDip As Single = 0.0F, Optional maxWidthDip As Single = 0.0F)
            If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
            Dim normalizedMinWidthDip As Single = Math.Max(0.0F, minWidthDip)
            Dim normalizedMaxWidthDip As Single = Math.Max(0.0F, maxWidthDip)
            If normalizedMaxWidthDip > 0.0F AndAlso normalizedMinWidthDip > normalizedMaxWidthDip Then normalizedMinWidthDip = normalizedMaxWidthDip
            Dim entry As New ToolbarEntry() With {
                .Id = If(id, String.Empty),
                .Kind = kind,
                .Control = control,
                .WidthDip = Math.Max(0.0F, widthDip),
                .Sizing = sizing,
                .Alignment = alignment,
                .MinWidthDip = normalizedMinWidthDip,
                .MaxWidthDip = normalizedMaxWidthDip
            }
            _items.Add(entry)
            ' The control becomes a registered child of the toolbar, and ClearItems and Dispose
            ' later unregister and dispose it, including controls supplied by the caller.
            RegisterChild(control)

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.AddControlInternal")
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Reference comparison, so two entries sharing a control resolve to the first; no match
        ''' yields an empty string.
        ''' </summary>
        Private Function FindIdByControl(control As DRAVOLIOControlBase) As String
            For Each item In _items
                If item Is Nothing Then Continue For
                If ReferenceEquals(item.Control, control) Then Return item.Id
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Gives each created control a Name of "Toolbar_" plus the trimmed id, or "ToolbarItem"
        ''' when the id is blank.
        ''' </summary>
        Private Shared Function SafeName(id As String) As String
            If String.IsNullOrWhiteSpace(id) Then Return "ToolbarItem"
            Return "Toolbar_" & id.Trim()
        End Function

#End Region

        ''' <summary>
        ''' Translates the tool kind to an icon kind and delegates, so tool buttons and raw icon
        ''' buttons share one code path and width default.
        ''' </summary>
        Friend Function AddToolButton(id As String, toolKind As DRAVOLIOToolbarToolKind, Optional widthDip As Single = 0.0F, Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As GlyphButton
            Return AddIconButtonInternal(id, MapToolKindToIconKind(toolKind), widthDip, alignment)
        End Function

        ''' <summary>
        ''' A widthDip of 0 or less takes the toolbar's current default button width at the time of
        ''' the call, so changing the default later does not resize existing buttons. No min or max
        ''' width is set.
        ''' </summary>
        Friend Function AddIconButtonInternal(id As String, iconKind As DRAVOLIOIconKind, Optional widthDip As Single = 0.0F, Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional iconStyle As DRAVOLIOIconStyle = DRAVOLIOIconStyle.Outline) As GlyphButton
            Dim btn As New GlyphButton() With {
                .Name = SafeName(id),
                .IconKind = iconKind,
                .IconStyle = iconStyle,
                .Intent = GlyphButtonIntent.Toolbar
            }

            AddHandler btn.Click, AddressOf OnInternalButtonClick
            AddControlInternal(id, btn, If(widthDip > 0F, widthDip, _defaultButtonWidthDip), DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fixed, alignment, 0.0F, 0.0F)

            Return btn
        End Function


        ''' <summary>
        ''' For Fixed sizing the width is raised to the minimum: widthDip 60 with minWidthDip 90
        ''' stores 90. For any other sizing the width is zeroed and the box takes its share of
        ''' flexible space. A Nothing placeholder becomes empty.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Function AddSearchBox(id As String, Optional placeholder As String = "Search...", Optional widthDip As Single = 180.0F, Optional sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed, Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional minWidthDip As Single = 90.0F, Optional maxWidthDip As Single = 0.0F) As DRAVOLIOSearchTextBox
            Dim box As New DRAVOLIOSearchTextBox() With {
                .Name = SafeName(id),
                .Placeholder = If(placeholder, String.Empty)
            }
            If sizing = DRAVOLIOToolbarItemSizing.Fixed Then
                widthDip = Math.Max(minWidthDip, widthDip)
            Else
                widthDip = 0.0F
            End If
            AddControlInternal(id, box, widthDip, DRAVOLIOToolbarItemKind.Control, sizing, alignment, minWidthDip, maxWidthDip)
            Return box
        End Function

        ''' <summary>
        ''' The entry keeps the caller's id, possibly empty, while the control name falls back to
        ''' "Separator". The width is the current default separator width, copied at the time of the
        ''' call.
        ''' </summary>
        Public Function AddSeparator(Optional id As String = "", Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As DRAVOLIOToolbarSeparator
            Dim sep As New DRAVOLIOToolbarSeparator() With {
                .Name = SafeName(If(String.IsNullOrWhiteSpace(id), "Separator", id))
            }
            AddControlInternal(id, sep, _defaultSeparatorWidthDip, DRAVOLIOToolbarItemKind.Separator, DRAVOLIOToolbarItemSizing.Fixed, alignment, 0.0F, 0.0F)
            Return sep
        End Function

        ''' <summary>
        ''' A fixed-width spacer stored with kind Control, not a special kind, so it takes part in
        ''' layout like any fixed item. A width that scales to 1 pixel or less still counts toward
        ''' the gap total but receives empty bounds.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Function AddSpacer(Optional id As String = "", Optional widthDip As Single = 8.0F, Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left) As DRAVOLIOToolbarSpacer
            Dim spc As New DRAVOLIOToolbarSpacer() With {
                .Name = SafeName(If(String.IsNullOrWhiteSpace(id), "Spacer", id))
            }
            AddControlInternal(id, spc, Math.Max(0.0F, widthDip), DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fixed, alignment, 0.0F, 0.0F)
            Return spc
        End Function

        ''' <summary>
        ''' Stored as a Fill entry, so it shares the leftover width equally with every other fill
        ''' item, then is clamped by its own min and max. Its alignment is stored but fill items are
        ''' laid out after the left items regardless.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Function AddFlexibleSpacer(Optional id As String = "", Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional minWidthDip As Single = 0.0F, Optional maxWidthDip As Single = 0.0F) As DRAVOLIOToolbarSpacer
            Dim spc As New DRAVOLIOToolbarSpacer() With {
                .Name = SafeName(If(String.IsNullOrWhiteSpace(id), "FlexibleSpacer", id))
            }
            AddControlInternal(id, spc, 0.0F, DRAVOLIOToolbarItemKind.FlexibleSpace, DRAVOLIOToolbarItemSizing.Fill, alignment, minWidthDip, maxWidthDip)
            Return spc
        End Function

#Region "Custom Controls"

        ''' <summary>
        ''' Fixed sizing demands a positive width and throws otherwise; Fill forces the width to 0.
        ''' The control is hosted as given: no click wiring and no name change.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Sub AddControl(id As String, control As DRAVOLIOControlBase, widthDip As Single, Optional sizing As DRAVOLIOToolbarItemSizing = DRAVOLIOToolbarItemSizing.Fixed, Optional alignment As DRAVOLIOToolbarItemAlignment = DRAVOLIOToolbarItemAlignment.Left, Optional minWidthDip As Single = 0.0F, Optional maxWidthDip As Single = 0.0F)
            If sizing = DRAVOLIOToolbarItemSizing.Fixed AndAlso widthDip <= 0.0F Then Throw New ArgumentOutOfRangeException(NameOf(widthDip))
            If sizing = DRAVOLIOToolbarItemSizing.Fill Then widthDip = 0.0F
            AddControlInternal(id, control, widthDip, DRAVOLIOToolbarItemKind.Control, sizing, alignment, minWidthDip, maxWidthDip)
        End Sub

        ''' <summary>
        ''' Shorthand for AddControl with Fill sizing and Left alignment.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Public Sub AddFillControl(id As String, control As DRAVOLIOControlBase, Optional minWidthDip As Single = 0.0F, Optional maxWidthDip As Single = 0.0F)
            AddControlInternal(id, control, 0.0F, DRAVOLIOToolbarItemKind.Control, DRAVOLIOToolbarItemSizing.Fill, DRAVOLIOToolbarItemAlignment.Left, minWidthDip, maxWidthDip)
        End Sub

#End Region

#Region "Item Metrics"

        ''' <summary>
        ''' Always switches the entry to Fixed, so calling it on a fill item stops that item from
        ''' sharing flexible space. An unknown id does nothing.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetItemWidth(id As String, widthDip As Single)
            Dim entry = FindEntry(id)
            ' An unchanged fixed width asks for no layout or frame, so an owner may set it on
            ' every frame it renders.
            If entry IsNot Nothing AndAlso entry.Sizing = DRAVOLIOToolbarItemSizing.Fixed AndAlso entry.WidthDip = Math.Max(0.0F, widthDip) Then Return
            If entry IsNot Nothing Then
                entry.WidthDip = Math.Max(0.0F, widthDip)
                entry.Sizing = DRAVOLIOToolbarItemSizing.Fixed
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.SetItemWidth")
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Resolves a min/max conflict by raising the max: with max 150, setting min 200 makes max
        ''' 200 too. SetItemMaxWidth resolves the same conflict the other way, and
        ''' AddControlInternal lowers the min.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetItemMinWidth(id As String, minWidthDip As Single)
            Dim entry = FindEntry(id)
            If entry IsNot Nothing Then
                entry.MinWidthDip = Math.Max(0.0F, minWidthDip)
                If entry.MaxWidthDip > 0.0F AndAlso entry.MinWidthDip > entry.MaxWidthDip Then entry.MaxWidthDip = entry.MinWidthDip
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.SetItemMinWidth")
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Lowers the min when the new positive max is below it. A max of 0 removes the upper
        ''' bound, since ClampWidthPx skips it.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetItemMaxWidth(id As String, maxWidthDip As Single)
            Dim entry = FindEntry(id)
            If entry IsNot Nothing Then
                entry.MaxWidthDip = Math.Max(0.0F, maxWidthDip)
                If entry.MaxWidthDip > 0.0F AndAlso entry.MinWidthDip > entry.MaxWidthDip Then entry.MinWidthDip = entry.MaxWidthDip
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.SetItemMaxWidth")
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' The width is kept only for Fixed sizing; any other sizing zeroes it, so switching back
        ''' to Fixed later needs a width again.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Sub SetItemSizing(id As String, sizing As DRAVOLIOToolbarItemSizing, Optional widthDip As Single = 0.0F)
            Dim entry = FindEntry(id)
            If entry IsNot Nothing Then
                entry.Sizing = sizing
                entry.WidthDip = If(sizing = DRAVOLIOToolbarItemSizing.Fixed, Math.Max(0.0F, widthDip), 0.0F)
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.SetItemSizing")
                InvalidateVisual()
            End If
        End Sub
        ''' <summary>
        ''' Tears down every entry: the click handler is detached for each of the three button types
        ''' the toolbar creates, then the child is unregistered and disposed. Recoverable dispose
        ''' failures are swallowed so one bad child does not stop the rest from being cleared.
        ''' </summary>
        Public Sub ClearItems()
            For Each item In _items
                If item Is Nothing OrElse item.Control Is Nothing Then Continue For
                Dim btn As GlyphButton = TryCast(item.Control, GlyphButton)
                If btn IsNot Nothing Then RemoveHandler btn.Click, AddressOf OnInternalButtonClick
                Dim commandBtn As DRAVOLIOButton = TryCast(item.Control, DRAVOLIOButton)
                If commandBtn IsNot Nothing Then RemoveHandler commandBtn.Click, AddressOf OnInternalButtonClick
                Dim splitBtn As DRAVOLIOSplitButton = TryCast(item.Control, DRAVOLIOSplitButton)
                If splitBtn IsNot Nothing Then RemoveHandler splitBtn.Click, AddressOf OnInternalButtonClick
                UnregisterChild(item.Control)
                Try
                    item.Control.Dispose()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowRecoverable(ex, Nothing, "ClearItems", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Reusable\Toolbar\DRAVOLIOToolbar.Items.vb", 290)
                End Try
            Next

            ' The list is cleared only after every child is released, so a failed dispose does not
            ' leave a half-emptied list.
            _items.Clear()

            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.ClearItems")
            InvalidateVisual()
        End Sub

#End Region

#Region "Public API Geometry"

        ''' <summary>
        ''' Sets local layout bounds in logical units; negative width or height collapses to zero
        ''' size at the given origin.
        ''' </summary>
        Friend Sub SetBounds(bounds As SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(x, y, x + Math.Max(0.0F, width), y + Math.Max(0.0F, height)))
        End Sub

        Friend Function WithBounds(bounds As SKRect) As DRAVOLIOToolbar
            SetBounds(bounds)
            Return Me
        End Function
        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOToolbar
            SetBounds(x, y, width, height)
            Return Me
        End Function

#End Region

#Region "Tunables"

        ''' <summary>
        ''' The With methods route through the properties, so zero clamping and change detection
        ''' apply.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithHorizontalPadding(value As Single) As DRAVOLIOToolbar
            HorizontalPaddingDip = value
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithVerticalInset(value As Single) As DRAVOLIOToolbar
            VerticalInsetDip = value
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithGap(value As Single) As DRAVOLIOToolbar
            GapDip = value
            Return Me
        End Function

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Function WithItemHeight(value As Single) As DRAVOLIOToolbar
            ItemHeightDip = value
            Return Me
        End Function

        ''' <summary>
        ''' Each tunable setter clamps to zero or above and requests a layout refresh and repaint
        ''' only when the stored value actually changes.
        ''' </summary>
        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property HorizontalPaddingDip As Single
            Get
                Return _horizontalPaddingDip
            End Get
            Set(value As Single)
                value = Math.Max(0.0F, value)
                If _horizontalPaddingDip <> value Then
                    _horizontalPaddingDip = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.HorizontalPaddingDip")
                    InvalidateVisual()
                End If
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property VerticalInsetDip As Single
            Get
                Return _verticalInsetDip
            End Get
            Set(value As Single)
                value = Math.Max(0.0F, value)
                If _verticalInsetDip <> value Then
                    _verticalInsetDip = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.VerticalInsetDip")
                    InvalidateVisual()
                End If
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property GapDip As Single
            Get
                Return _gapDip
            End Get
            Set(value As Single)
                value = Math.Max(0.0F, value)
                If _gapDip <> value Then
                    _gapDip = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.GapDip")
                    InvalidateVisual()
                End If
            End Set
        End Property

        <EditorBrowsable(EditorBrowsableState.Advanced)>
        Friend Property ItemHeightDip As Single
            Get
                Return _itemHeightDip
            End Get
            Set(value As Single)
                ' Item height goes through the shared metrics resolver rather than a zero clamp,
                ' so the stored value may differ from the one assigned.
                value = DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarItemHeight(value)
                If _itemHeightDip <> value Then
                    _itemHeightDip = value
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOToolbar.ItemHeightDip")
                    InvalidateVisual()
                End If
            End Set
        End Property

#End Region

#Region "Intrinsic Size"

        ''' <summary>
        ''' Both layout-participant queries measure through MeasureIntrinsicSize with the current
        ''' size intent; a Nothing context becomes a default size context.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
        End Function

        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' Hidden entries and entries without a control are skipped. Fixed items add their WidthDip
        ''' and fill items add only their MinWidthDip, so flexible items contribute their minimum to
        ''' the desired width.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                             intent As DRAVOLIOSize
                                            ) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize

            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)

            Dim visibleCount As Integer = 0
            Dim fixedWidthDip As Single = 0.0F
            Dim flexibleMinWidthDip As Single = 0.0F
            Dim hasFlexibleItem As Boolean = False

            For Each item In _items
                If Not IsEntryVisible(item) Then Continue For

                visibleCount += 1

                If item.Sizing = DRAVOLIOToolbarItemSizing.Fill Then
                    hasFlexibleItem = True
                    flexibleMinWidthDip += Math.Max(0.0F, item.MinWidthDip)
                Else
                    fixedWidthDip += Math.Max(0.0F, item.WidthDip)
                End If
            Next

            ' The visible count goes to the resolver along with gap and default button width, so
            ' the gap total is derived there, not here.
            Dim desired As SkiaSharp.SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarDesiredSize(
                visibleCount,
                fixedWidthDip,
                flexibleMinWidthDip,
                _horizontalPaddingDip,
                _verticalInsetDip,
                _gapDip,
                _itemHeightDip,
                _defaultButtonWidthDip
            )

            ' The minimum size uses only the fill items' minimum widths plus padding, inset and
            ' item height; fixed items do not raise it.
            Dim min As SkiaSharp.SKSize = DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarMinimumSize(
                flexibleMinWidthDip,
                _horizontalPaddingDip,
                _verticalInsetDip,
                _itemHeightDip
            )

            ' The maximum is unbounded in both directions, and hasFlexibleItem tells the resolver
            ' whether the toolbar contains any fill item.
            Return DRAVOLIOSizeResolver.FromMeasured(
                desired,
                min,
                New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                safeContext,
                hasFlexibleItem,
                False,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateToolbarContentInset(_horizontalPaddingDip, _verticalInsetDip),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False
            )
        End Function

        ''' <summary>
        ''' Converts the layout context to a size context; MeasureIntrinsicSize passes it through
        ''' EnsureContext again.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            Return context.ToSizeContext()
        End Function

#End Region

        ''' <summary>
        ''' On disposal all hosted children are unregistered and disposed through ClearItems before
        ''' the base class cleans up.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                ClearItems()
            End If
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Layout runs inside the render pass: a fresh plan is built from the current bounds and
        ''' metrics each frame, so child bounds reflect the most recent frame. Nothing is drawn or
        ''' laid out when the canvas or context is missing or either side is 1 pixel or less.
        ''' </summary>
        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim plan As DRAVOLIOToolbarLayoutPlan = DRAVOLIOToolbarLayoutPlan.Create(ctx, pixelBounds, Me.SizeIntent, _horizontalPaddingDip, _verticalInsetDip, _gapDip, _itemHeightDip)
            _lastLayoutPlan = plan
            Dim surfaceDpi As Single = plan.Dpi
            Dim layoutRectIsSlotContent As Boolean = False
            DRAVOLIOSurfaceMaterialComponentGateway.TryDrawToolbarSurface(canvas, ctx, pixelBounds, _surfaceMaterialKey, surfaceDpi, plan.CornerRadiusPx, 1.0F, 3, 2, DRAVOLIOSurfaceFrameStrength.Level3, True)
            ' The bar rectangle is snapped to half pixels. ResolveToolbarLayoutRectPx may flip
            ' layoutRectIsSlotContent to True, which later removes padding and inset from the
            ' layout.
            _layout.BarRectPx = PixelSnap.SnapRectHalf(ResolveToolbarLayoutRectPx(pixelBounds, surfaceDpi, layoutRectIsSlotContent))
            _layout.Slots = Array.Empty(Of DRAVOLIOToolbarLayoutSlot)()
            ' The surface is drawn before children are placed, so placement does not affect the
            ' surface drawn this frame.
            ApplySmartLayout(plan, layoutRectIsSlotContent)
        End Sub

        ''' <summary>
        ''' Converts the logical content bounds to pixels by multiplying each edge by dpi; with dpi
        ''' 2, a content rect of 10,4,210,40 becomes 20,8,420,80. Falls back to the raw pixel
        ''' bounds, leaving the flag False, when dpi is not positive or the content bounds are empty
        ''' or 1 unit or less.
        ''' </summary>
        Private Function ResolveToolbarLayoutRectPx(pixelBounds As SKRect, dpi As Single, ByRef usesSlotContentRect As Boolean) As SKRect
            usesSlotContentRect = False
            If dpi <= 0.0F Then Return pixelBounds

            Dim slotContentBounds As SKRect = GetLayoutContentBoundsLogicalInternal()
            If slotContentBounds.IsEmpty OrElse slotContentBounds.Width <= 1.0F OrElse slotContentBounds.Height <= 1.0F Then
                Return pixelBounds
            End If

            usesSlotContentRect = True
            Return New SKRect(
                slotContentBounds.Left * dpi,
                slotContentBounds.Top * dpi,
                slotContentBounds.Right * dpi,
                slotContentBounds.Bottom * dpi)
        End Function

        Private Sub ClearLayoutItemBuckets()
            _layoutLeftItems.Clear()
            _layoutRightItems.Clear()
            _layoutFillItems.Clear()
        End Sub

        ''' <summary>
        ''' Every child is first reset to empty bounds, so anything not placed this pass (hidden,
        ''' too narrow or overflowing) is left with no area. Example: 400 px available, left fixed
        ''' 100, right fixed 60, four visible items and 8 px gap gives 400 − 100 − 60 − 24 = 216 px
        ''' flexible, so two fill items each get 108 before clamping.
        ''' </summary>
        Private Sub ApplySmartLayout(plan As DRAVOLIOToolbarLayoutPlan, layoutRectIsSlotContent As Boolean)
            If plan Is Nothing Then Return

            Dim dpi As Single = plan.Dpi
            If dpi <= 0.0F Then Return

            Dim metricDpi As Single = plan.MetricDpi
            ClearLayoutItemBuckets()

            For Each item In _items
                If item Is Nothing OrElse item.Control Is Nothing Then Continue For
                item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
            Next

            ' The reset above runs even on these early exits, so shrinking the bar below 1 pixel
            ' still clears stale child bounds.
            If _items.Count = 0 Then Return
            If _layout.BarRectPx.Width <= 1.0F OrElse _layout.BarRectPx.Height <= 1.0F Then Return

            ' When the bar rect already came from the slot content bounds, padding and inset are
            ' treated as zero and the rect is used as-is.
            Dim horizontalPaddingPx As Single = If(layoutRectIsSlotContent, 0.0F, plan.HorizontalPaddingPx)
            Dim verticalInsetPx As Single = If(layoutRectIsSlotContent, 0.0F, plan.VerticalInsetPx)
            Dim innerRect As SKRect = _layout.BarRectPx
            Dim availableWidth As Single = innerRect.Width - horizontalPaddingPx * 2.0F
            If availableWidth <= 1.0F Then Return

            Dim leftItems As List(Of ToolbarEntry) = _layoutLeftItems
            Dim rightItems As List(Of ToolbarEntry) = _layoutRightItems
            Dim fillItems As List(Of ToolbarEntry) = _layoutFillItems

            ' Fill sizing outranks alignment, so a right-aligned fill item still lands in the fill
            ' bucket. Only an explicit Right alignment goes right; every other value goes left.
            For Each item In _items
                If Not IsEntryVisible(item) Then Continue For

                If item.Sizing = DRAVOLIOToolbarItemSizing.Fill Then
                    fillItems.Add(item)
                ElseIf item.Alignment = DRAVOLIOToolbarItemAlignment.Right Then
                    rightItems.Add(item)
                Else
                    leftItems.Add(item)
                End If
            Next

            Dim fixedLeftWidthPx As Single = SumFixedWidthPx(leftItems, metricDpi)
            Dim fixedRightWidthPx As Single = SumFixedWidthPx(rightItems, metricDpi)

            Dim visibleCount As Integer = leftItems.Count + rightItems.Count + fillItems.Count
            If visibleCount = 0 Then Return

            Dim gapPx As Single = plan.GapPx
            ' One gap between each pair of visible items, counted across all three buckets.
            Dim totalGapWidthPx As Single = CSng(Math.Max(0, visibleCount - 1)) * gapPx

            Dim flexibleWidthPx As Single = availableWidth - fixedLeftWidthPx - fixedRightWidthPx - totalGapWidthPx
            If flexibleWidthPx < 0.0F Then flexibleWidthPx = 0.0F

            Dim perFlexibleWidthPx As Single = 0.0F
            ' Fill items split the remainder equally. A negative remainder was clamped to 0 above,
            ' so fill items then rely on their min width and usually fail the overflow check.
            If fillItems.Count > 0 Then perFlexibleWidthPx = flexibleWidthPx / CSng(fillItems.Count)

            ' Item height is capped by the bar height minus both insets, and topPx centers the
            ' item row vertically in the bar.
            Dim itemHeightPx As Single = Math.Min(plan.ItemHeightPx, _layout.BarRectPx.Height - verticalInsetPx * 2.0F)
            If itemHeightPx <= 1.0F Then Return

            Dim topPx As Single = _layout.BarRectPx.Top + (_layout.BarRectPx.Height - itemHeightPx) * 0.5F
            Dim currentLeftPx As Single = _layout.BarRectPx.Left + horizontalPaddingPx
            Dim currentRightPx As Single = _layout.BarRectPx.Right - horizontalPaddingPx

            ' Left items are placed first against the still-untouched right edge, so they take
            ' space before right items do; right items are then limited by where the left run
            ' ended.
            For Each item In leftItems
                currentLeftPx = PlaceLeftItem(item, currentLeftPx, topPx, itemHeightPx, dpi, metricDpi, gapPx, currentRightPx)
            Next

            ' Walking right items from last to first while moving leftward keeps their insertion
            ' order reading left to right, with the last-added item at the far right.
            For i As Integer = rightItems.Count - 1 To 0 Step -1
                currentRightPx = PlaceRightItem(rightItems(i), currentRightPx, topPx, itemHeightPx, dpi, metricDpi, gapPx, currentLeftPx)
            Next

            ' Fill items take the space after the left run, in insertion order. Each is clamped by
            ' its own min and max, and one that would cross the right run, beyond the overlap
            ' tolerance, is given empty bounds while later ones are still tried.
            For Each item In fillItems
                Dim widthPx As Single = ClampWidthPx(perFlexibleWidthPx, item.MinWidthDip, item.MaxWidthDip, metricDpi)
                If widthPx <= 1.0F Then
                    item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                    Continue For
                End If
                If currentLeftPx + widthPx > currentRightPx + Values.ToolbarTokens.PixelOverlapTolerance Then
                    item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                    Continue For
                End If

                Dim rectPx As SKRect = PixelSnap.SnapRectHalf(New SKRect(currentLeftPx, topPx, currentLeftPx + widthPx, topPx + itemHeightPx))
                SetControlBoundsFromPixelRect(item.Control, rectPx, dpi)
                currentLeftPx = rectPx.Right + gapPx
            Next
        End Sub

        ''' <summary>
        ''' An entry counts as visible only when it has a control and that control's Visible flag is
        ''' set; both measurement and layout use this test.
        ''' </summary>
        Private Shared Function IsEntryVisible(item As ToolbarEntry) As Boolean
            If item Is Nothing OrElse item.Control Is Nothing Then Return False
            Return item.Control.Visible
        End Function

        ''' <summary>
        ''' Multiplies each visible fixed width by metricDpi, treating a non-positive metricDpi as
        ''' 1.
        ''' </summary>
        Private Function SumFixedWidthPx(items As List(Of ToolbarEntry), metricDpi As Single) As Single
            Dim total As Single = 0.0F
            Dim safeMetricDpi As Single = If(metricDpi > 0.0F, metricDpi, 1.0F)

            For Each item In items
                If Not IsEntryVisible(item) Then Continue For
                total += Math.Max(0.0F, item.WidthDip) * safeMetricDpi
            Next

            Return total
        End Function

        ''' <summary>
        ''' Returns the next x after this item plus one gap. Items that scale to 1 pixel or less, or
        ''' would pass maxRightPx beyond the overlap tolerance, get empty bounds and return xPx
        ''' unchanged, so a later narrower item can still fit. The width scale factor never drops
        ''' below 0.01.
        ''' </summary>
        Private Function PlaceLeftItem(item As ToolbarEntry, xPx As Single, yPx As Single, heightPx As Single, dpi As Single, metricDpi As Single, gapPx As Single, maxRightPx As Single) As Single
            If Not IsEntryVisible(item) Then Return xPx

            Dim widthPx As Single = Math.Max(0.0F, item.WidthDip) * Math.Max(0.01F, metricDpi)
            If widthPx <= 1.0F Then
                item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return xPx
            End If
            If xPx + widthPx > maxRightPx + Values.ToolbarTokens.PixelOverlapTolerance Then
                item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return xPx
            End If

            Dim rectPx As SKRect = PixelSnap.SnapRectHalf(New SKRect(xPx, yPx, xPx + widthPx, yPx + heightPx))
            SetControlBoundsFromPixelRect(item.Control, rectPx, dpi)
            Return rectPx.Right + gapPx
        End Function

        ''' <summary>
        ''' Mirror of PlaceLeftItem working leftward: returns the new right edge, the snapped left
        ''' edge minus one gap, or leaves rightPx unchanged when the item is skipped.
        ''' </summary>
        Private Function PlaceRightItem(item As ToolbarEntry, rightPx As Single, yPx As Single, heightPx As Single, dpi As Single, metricDpi As Single, gapPx As Single, minLeftPx As Single) As Single
            If Not IsEntryVisible(item) Then Return rightPx

            Dim widthPx As Single = Math.Max(0.0F, item.WidthDip) * Math.Max(0.01F, metricDpi)
            If widthPx <= 1.0F Then
                item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return rightPx
            End If

            Dim leftPx As Single = rightPx - widthPx
            If leftPx < minLeftPx - Values.ToolbarTokens.PixelOverlapTolerance Then
                item.Control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return rightPx
            End If

            Dim rectPx As SKRect = PixelSnap.SnapRectHalf(New SKRect(leftPx, yPx, rightPx, yPx + heightPx))
            SetControlBoundsFromPixelRect(item.Control, rectPx, dpi)
            Return rectPx.Left - gapPx
        End Function

        ''' <summary>
        ''' Converts a snapped pixel rect back to logical units by dividing by dpi; a rect 1 pixel
        ''' or less on either side becomes empty bounds.
        ''' </summary>
        Private Shared Sub SetControlBoundsFromPixelRect(control As DRAVOLIOControlBase, rectPx As SKRect, dpi As Single)
            If control Is Nothing OrElse dpi <= 0.0F Then Return
            If rectPx.Width <= 1.0F OrElse rectPx.Height <= 1.0F Then
                control.SetLocalLayoutBoundsInternal(SKRect.Empty)
                Return
            End If
            control.SetLocalLayoutBoundsInternal(New SKRect(rectPx.Left / dpi, rectPx.Top / dpi, rectPx.Right / dpi, rectPx.Bottom / dpi))
        End Sub

        ''' <summary>
        ''' Applies min first, then max, both scaled by metricDpi (non-positive treated as 1), so
        ''' with min 100 and max 80 dip the max wins and the result is 80 × metricDpi. A bound of 0
        ''' is ignored.
        ''' </summary>
        Private Shared Function ClampWidthPx(valuePx As Single, minWidthDip As Single, maxWidthDip As Single, metricDpi As Single) As Single
            Dim safeMetricDpi As Single = If(metricDpi > 0.0F, metricDpi, 1.0F)
            Dim widthPx As Single = Math.Max(0.0F, valuePx)
            If minWidthDip > 0.0F Then widthPx = Math.Max(minWidthDip * safeMetricDpi, widthPx)
            If maxWidthDip > 0.0F Then widthPx = Math.Min(maxWidthDip * safeMetricDpi, widthPx)
            Return widthPx
        End Function

    End Class

End Namespace
