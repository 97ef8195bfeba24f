Imports SkiaSharp

Namespace ZenleNor.Controls
''' <summary>
''' Passive composition rules for the future DRAVOLIO Operation Progress Box.
'''
''' The live boundary still uses the frozen Toast-owned composition and
''' percent-read-gateway route.  This file prepares the common rules that the
''' future real Operation Progress Box must use later, so title / progress /
''' lifetime policy does not get split back into a separate reusable axis.
''' </summary>
Friend NotInheritable Class DRAVOLIOOperationProgressBoxPolicy

    ''' <summary>
    ''' Holds only shared members; the private constructor keeps it from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Const DefaultTitleText As String = "Processing..."
    Friend Const DefaultStatusText As String = "Please wait..."

    ''' <summary>
    ''' Null, blank or whitespace-only input falls back to DefaultTitleText, so the title slot is
    ''' never empty.
    ''' </summary>
    Friend Shared Function NormalizeTitleText(value As String) As String
        Dim normalized As String = NormalizeText(value)
        Return If(normalized.Length = 0, DefaultTitleText, normalized)
    End Function

    ''' <summary>
    ''' Same rule as the title, with DefaultStatusText as the fallback.
    ''' </summary>
    Friend Shared Function NormalizeStatusText(value As String) As String
        Dim normalized As String = NormalizeText(value)
        Return If(normalized.Length = 0, DefaultStatusText, normalized)
    End Function

    ''' <summary>
    ''' Unlike the two above, an empty result stays empty, so callers must handle "".
    ''' </summary>
    Friend Shared Function NormalizeOptionalText(value As String) As String
        Return NormalizeText(value)
    End Function

    ''' <summary>
    ''' Common text source for any passive state display in the real Operation
    ''' Progress Box.  Toast percent-only rendering still uses the value-only
    ''' gateway directly; this method is the common percent text owner for the
    ''' real box readiness stage.
    ''' </summary>
    Friend Shared Function ResolvePercentText(minimum As Double, maximum As Double, value As Double) As String
        Return DRAVOLIOProgressBarValuePolicy.ResolvePercentText(minimum, maximum, value)
    End Function

    ''' <summary>
    ''' Future real Operation Progress Box must use this same passive layout
    ''' plan whether or not the visible box is mounted as a standalone surface
    ''' or a Toast child.  This file stays passive: it prepares the
    ''' shared owner but does not create a runtime route from DRAVOLIOProgress to
    ''' Toast / child construction or levitate registration.
    '''
    ''' The owner is intentionally a normalized canvas/content rectangle, not a
    ''' hard min/max rectangle guess.  When a caller has a measured bounds plan,
    ''' pass that content rectangle; when it has only a minimum idle size, pass
    ''' the measured idle size from DRAVOLIOLayoutEngine / child mounting logic.
    ''' Title, progress bar, and status must all share this plan instead of
    ''' keeping another local y-coordinate formula.
    ''' </summary>
    Friend Shared Function BuildLayoutPlan(owner As SKRect) As DRAVOLIOOperationProgressBoxLayoutPlan
        ' A zero or negative owner gives Empty, with all three rects SKRect.Empty, rather than
        ' inverted rectangles.
        If owner.Width <= 0.0F OrElse owner.Height <= 0.0F Then Return DRAVOLIOOperationProgressBoxLayoutPlan.Empty

        ' Insets are 20 left and right and 16 top and bottom, so the owner must be at least 200
        ' wide to pass the next check.
        Dim content As New SKRect(owner.Left + Values.OperationProgressBoxTokens.PaddingLeft, owner.Top + Values.OperationProgressBoxTokens.PaddingTop, owner.Right - Values.OperationProgressBoxTokens.PaddingRight, owner.Bottom - Values.OperationProgressBoxTokens.PaddingBottom)
        If content.Width < Values.OperationProgressBoxTokens.MinContentWidth OrElse content.Height <= 1.0F Then Return DRAVOLIOOperationProgressBoxLayoutPlan.Empty

        ' On a very short content box the title takes its height first, and status gets only what
        ' is left, possibly zero.
        Dim titleHeight As Single = Math.Min(Values.OperationProgressBoxTokens.TitleHeight, content.Height)
        Dim statusHeight As Single = Math.Min(Values.OperationProgressBoxTokens.StatusHeight, Math.Max(0.0F, content.Height - titleHeight))
        Dim titleStatusGap As Single = Values.OperationProgressBoxTokens.TitleToProgressGap
        Dim statusBarGap As Single = Values.OperationProgressBoxTokens.ProgressToStatusGap

        ' Example: content 88 high gives 88 - 22 - 20 - 12 - 10 = 24 for the bar, inside the
        ' 18..30 range.
        Dim progressHeight As Single = content.Height - titleHeight - statusHeight - titleStatusGap - statusBarGap
        If progressHeight < Values.OperationProgressBoxTokens.MinProgressHeight Then
            ' The gaps shrink by the shortfall, title gap first, then the status gap. With
            ' content 70 the raw bar is 6, the title gap becomes 0, and the bar is recomputed as 18.
            statusBarGap = Math.Max(0.0F, statusBarGap + Math.Min(0.0F, titleStatusGap + progressHeight - Values.OperationProgressBoxTokens.MinProgressHeight))
            titleStatusGap = Math.Max(0.0F, titleStatusGap + progressHeight - Values.OperationProgressBoxTokens.MinProgressHeight)
            progressHeight = content.Height - titleHeight - statusHeight - titleStatusGap - statusBarGap
        End If

        ' The bar is always 18 to 30 high, and extra height is never given to it.
        progressHeight = Math.Max(Values.OperationProgressBoxTokens.MinProgressHeight, Math.Min(Values.OperationProgressBoxTokens.ProgressHeight, progressHeight))

        ' 18 is a floor even here: with content 50 the bar stays 18 although only 8 is free.
        If content.Height < titleHeight + titleStatusGap + progressHeight + statusBarGap + statusHeight Then
            progressHeight = Math.Max(Values.OperationProgressBoxTokens.MinProgressHeight, content.Height - titleHeight - titleStatusGap - statusBarGap - statusHeight)
        End If

        Dim cursor As Single = content.Top
        Dim titleBounds As New SKRect(content.Left, cursor, content.Right, cursor + titleHeight)
        cursor += titleHeight + titleStatusGap
        Dim progressBounds As New SKRect(content.Left, cursor, content.Right, cursor + progressHeight)
        ' Status is anchored to content.Bottom, not to the cursor. Spare height collects between
        ' bar and status, and when the floor wins the bar reaches into the status band.
        Dim statusBounds As New SKRect(content.Left, content.Bottom - statusHeight, content.Right, content.Bottom)

        Return New DRAVOLIOOperationProgressBoxLayoutPlan(titleBounds, progressBounds, statusBounds)
    End Function

    ''' <summary>
    ''' The common owners stay helpers instead of a runtime
    ''' progress-box-specific child-mounting or levitate route.  The explicit
    ''' methods below make the final manifest readable and give later
    ''' real-box validation one small place to check the passive ownership rule.
    ''' </summary>
    Friend Shared Function HasChildConstructionPolicy() As Boolean
        ' These four return a constant True; nothing is inspected at run time.
        Return True
    End Function

    Friend Shared Function HasPercentSyncPolicy() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoProgressLifetimeOwner() As Boolean
        Return True
    End Function

    Friend Shared Function HasNoActionOrCancelSlotRoute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Null becomes "", the ends are trimmed, and runs of ordinary spaces collapse to one; tabs and
    ''' line breaks inside the text are kept.
    ''' </summary>
    Private Shared Function NormalizeText(value As String) As String
        Dim normalized As String = (If(value, String.Empty)).Trim()
        ' One Replace pass only halves a run, hence the loop: "a    b" becomes "a  b", then "a b".
        While normalized.Contains("  ")
            normalized = normalized.Replace("  ", " ")
        End While
        Return normalized
    End Function

End Class

''' <summary>
''' Shared runtime layout contract consumed by DRAVOLIOProgress and later by
''' Toast-mounted / standalone DRAVOLIO Operation Progress Box.  Rectangles are in the box local coordinate system after border,
''' padding, chrome and slot-border offsets have already been subtracted by the
''' caller.
''' </summary>
Friend NotInheritable Class DRAVOLIOOperationProgressBoxLayoutPlan

    ''' <summary>
    ''' Shared result for unusable owners; all three bounds are SKRect.Empty.
    ''' </summary>
    Friend Shared ReadOnly Property Empty As DRAVOLIOOperationProgressBoxLayoutPlan = New DRAVOLIOOperationProgressBoxLayoutPlan(
        titleBounds:=SKRect.Empty,
        progressBounds:=SKRect.Empty,
        statusBounds:=SKRect.Empty)

    Friend Sub New(titleBounds As SKRect, progressBounds As SKRect, statusBounds As SKRect)
        Me.TitleBounds = titleBounds
        Me.ProgressBounds = progressBounds
        Me.StatusBounds = statusBounds
    End Sub

    Friend ReadOnly Property TitleBounds As SKRect
    Friend ReadOnly Property ProgressBounds As SKRect
    Friend ReadOnly Property StatusBounds As SKRect

End Class

''' <summary>
''' Passive readiness pin for the current common owners.  This is not
''' a new renderer and does not create a new visual module; it only records that
''' the future real Operation Progress Box must consume the existing common
''' owners instead of splitting layout / percent text / lifetime source rules.
''' </summary>
Friend NotInheritable Class DRAVOLIOOperationProgressBoxReadinessManifest

    Friend Sub New(status As DRAVOLIOOperationProgressBoxReadinessStatus,
                   hasCompositionPolicy As Boolean,
                   hasPercentSyncPolicy As Boolean,
                   hasChildLayoutPolicy As Boolean,
                   hasSurfaceBoundary As Boolean,
                   progressLifetimeOwnerAbsent As Boolean,
                   actionOrCancelRouteAbsent As Boolean,
                   parallelOperationProgressRouteAbsent As Boolean)
        Me.Status = status
        Me.HasCompositionPolicy = hasCompositionPolicy
        Me.HasPercentSyncPolicy = hasPercentSyncPolicy
        Me.HasChildLayoutPolicy = hasChildLayoutPolicy
        Me.HasSurfaceBoundary = hasSurfaceBoundary
        Me.ProgressLifetimeOwnerAbsent = progressLifetimeOwnerAbsent
        Me.ActionOrCancelRouteAbsent = actionOrCancelRouteAbsent
        Me.ParallelOperationProgressRouteAbsent = parallelOperationProgressRouteAbsent
    End Sub

    Friend ReadOnly Property Status As DRAVOLIOOperationProgressBoxReadinessStatus
    Friend ReadOnly Property HasCompositionPolicy As Boolean
    Friend ReadOnly Property HasPercentSyncPolicy As Boolean
    Friend ReadOnly Property HasChildLayoutPolicy As Boolean
    Friend ReadOnly Property HasSurfaceBoundary As Boolean
    Friend ReadOnly Property ProgressLifetimeOwnerAbsent As Boolean
    Friend ReadOnly Property ActionOrCancelRouteAbsent As Boolean
    Friend ReadOnly Property ParallelOperationProgressRouteAbsent As Boolean

    ''' <summary>
    ''' Every flag is a fixed True and the status is a fixed Ready; nothing is checked when building
    ''' it.
    ''' </summary>
    Friend Shared Function CreateCurrent() As DRAVOLIOOperationProgressBoxReadinessManifest
        Return New DRAVOLIOOperationProgressBoxReadinessManifest(
            status:=DRAVOLIOOperationProgressBoxReadinessStatus.Ready,
            hasCompositionPolicy:=True,
            hasPercentSyncPolicy:=True,
            hasChildLayoutPolicy:=True,
            hasSurfaceBoundary:=True,
            progressLifetimeOwnerAbsent:=True,
            actionOrCancelRouteAbsent:=True,
            parallelOperationProgressRouteAbsent:=True)
    End Function

End Class
End Namespace
