' Passes content additions, removals and scrollable-area changes through to the owning float host,
' optionally shifting rectangles by a section rectangle so callers can place children relative to
' that section. AddFixed and SetScrollableArea shift their bounds into the owner's space, and
' SetScrollableArea shifts the returned area back. Scrollable children added through Add or
' AddScrollable keep their bounds as given.
Option Strict On
Option Explicit On

Imports SkiaSharp
Imports ZenleNor.Controls

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOPanelShellContentHost
        Private ReadOnly _owner As DRAVOLIOPanelShellFloatHost
        Private ReadOnly _sectionBoundsLogical As SKRect
        ''' <summary>
        ''' Set once in the constructor. When False, both translate helpers return their input
        ''' unchanged, so a host built with the one-argument constructor only forwards calls.
        ''' </summary>
        Private ReadOnly _hasSectionBounds As Boolean

        Friend Sub New(owner As DRAVOLIOPanelShellFloatHost)
            Me.New(owner, SKRect.Empty)
        End Sub

        Friend Sub New(owner As DRAVOLIOPanelShellFloatHost, relativeSectionBoundsLogical As SKRect)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _owner = owner
            _sectionBoundsLogical = relativeSectionBoundsLogical
            _hasSectionBounds = IsUsableBounds(relativeSectionBoundsLogical)
        End Sub

        ''' <summary>
        ''' Returns the rectangle as passed in, even when it was too small to be used for
        ''' translation.
        ''' </summary>
        Friend ReadOnly Property SectionBoundsLogical() As SKRect
            Get
                Return _sectionBoundsLogical
            End Get
        End Property

        Friend Sub Add(child As DRAVOLIOControlBase, relativeContentBoundsLogical As SKRect)
            AddScrollable(child, relativeContentBoundsLogical)
        End Sub

        Friend Sub AddFixed(child As DRAVOLIOControlBase, relativeContentBoundsLogical As SKRect)
            _owner.AddFixedContent(child, TranslateFromSection(relativeContentBoundsLogical))
        End Sub

        Friend Sub AddScrollable(child As DRAVOLIOControlBase, relativeScrollableBoundsLogical As SKRect)
            _owner.AddScrollableContent(child, relativeScrollableBoundsLogical)
        End Sub

        ''' <summary>
        ''' Round trip: with section (10,20,210,120), a request for (0,0,100,50) reaches the owner
        ''' as (10,20,110,70). The area the owner returns is then mapped back into section
        ''' coordinates.
        ''' </summary>
        Friend Function SetScrollableArea(relativeContentBoundsLogical As SKRect) As SKRect
            Dim contentArea As SKRect = _owner.SetScrollableArea(TranslateFromSection(relativeContentBoundsLogical))
            Return TranslateToSection(contentArea)
        End Function

        Friend Sub Remove(child As DRAVOLIOControlBase)
            _owner.RemoveContent(child)
        End Sub

        Friend Sub Clear()
            _owner.ClearContent()
        End Sub

        Private Function TranslateFromSection(relativeBoundsLogical As SKRect) As SKRect
            If Not _hasSectionBounds Then Return relativeBoundsLogical
            ' Right and Bottom are offset by the section's Left and Top, so the rectangle keeps
            ' its size. For example, (5,5,50,30) in a section starting at (10,20) becomes
            ' (15,25,60,50).
            Return New SKRect(
                _sectionBoundsLogical.Left + relativeBoundsLogical.Left,
                _sectionBoundsLogical.Top + relativeBoundsLogical.Top,
                _sectionBoundsLogical.Left + relativeBoundsLogical.Right,
                _sectionBoundsLogical.Top + relativeBoundsLogical.Bottom)
        End Function

        Private Function TranslateToSection(relativeBoundsLogical As SKRect) As SKRect
            If Not _hasSectionBounds Then Return relativeBoundsLogical
            Return New SKRect(
                relativeBoundsLogical.Left - _sectionBoundsLogical.Left,
                relativeBoundsLogical.Top - _sectionBoundsLogical.Top,
                relativeBoundsLogical.Right - _sectionBoundsLogical.Left,
                relativeBoundsLogical.Bottom - _sectionBoundsLogical.Top)
        End Function

        ''' <summary>
        ''' Both sides must exceed half a pixel, so a 0.4-wide section counts as no section.
        ''' </summary>
        Private Shared Function IsUsableBounds(bounds As SKRect) As Boolean
            Return Not bounds.IsEmpty AndAlso bounds.Width > 0.5F AndAlso bounds.Height > 0.5F
        End Function
    End Class
End Namespace
