' Stateless pagination rules: the shared functions clamp the page count, the current page and the
' window size into ranges set by tokens. ResolveKeyboardPage passes its arrow and page-key results
' through NormalizeCurrentPage, so those results stay within 1 to the normalized total.
' Right-to-left handling swaps both the arrow-key directions and the previous/next glyphs, so keys
' and visuals agree. The two constant properties supply values to the readiness manifest.
Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenleNor.Components
''' <summary>
''' Pure pagination navigation policy. It normalizes total/current/window values, provides
''' direction-aware previous/next glyphs, maps keyboard commands according to the layout
''' direction, and reports that no DataPager adapter and no virtualization owner exist.
''' </summary>
Friend NotInheritable Class DRAVOLIOPaginationNavigationPolicy
    ''' <summary>
    ''' The private constructor prevents instances, and every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeTotalPages(ByVal value As Integer) As Integer
        If value < 1 Then Return 1
        If value > ZenleNor.Values.PaginationTokens.MaximumTotalPages Then Return ZenleNor.Values.PaginationTokens.MaximumTotalPages
        Return value
    End Function

    Friend Shared Function NormalizeCurrentPage(
        ByVal value As Integer,
        ByVal totalPages As Integer) As Integer
        ' The total is normalized first, so a total of zero or less still means one page, and
        ' every value then resolves to 1.
        Dim pages As Integer = NormalizeTotalPages(totalPages)
        If value < 1 Then Return 1
        If value > pages Then Return pages
        Return value
    End Function

    ''' <summary>
    ''' The window is clamped and then forced odd: an in-range 4 becomes 5, and the second maximum
    ''' check pulls the value back if the increment stepped past the maximum.
    ''' </summary>
    Friend Shared Function NormalizePageWindow(ByVal value As Integer) As Integer
        Dim [next] As Integer = value
        If [next] < ZenleNor.Values.PaginationTokens.MinimumPageWindow Then [next] = ZenleNor.Values.PaginationTokens.MinimumPageWindow
        If [next] > ZenleNor.Values.PaginationTokens.MaximumPageWindow Then [next] = ZenleNor.Values.PaginationTokens.MaximumPageWindow
        If [next] Mod 2 = 0 Then [next] += 1
        If [next] > ZenleNor.Values.PaginationTokens.MaximumPageWindow Then [next] = ZenleNor.Values.PaginationTokens.MaximumPageWindow
        Return [next]
    End Function

    Friend Shared Function ResolveKeyboardPage(
        ByVal keyCode As System.Windows.Forms.Keys,
        ByVal currentPage As Integer,
        ByVal totalPages As Integer,
        ByVal isRtl As Boolean) As Integer
        Select Case keyCode
            Case System.Windows.Forms.Keys.Left
                ' In right-to-left layout the Left key moves forward: page 3 of 10 becomes 4,
                ' while left-to-right gives 2; a result past either end is clamped by
                ' NormalizeCurrentPage.
                Return If(isRtl, NormalizeCurrentPage(currentPage + 1, totalPages), NormalizeCurrentPage(currentPage - 1, totalPages))
            Case System.Windows.Forms.Keys.Right
                Return If(isRtl, NormalizeCurrentPage(currentPage - 1, totalPages), NormalizeCurrentPage(currentPage + 1, totalPages))
            Case System.Windows.Forms.Keys.Home
                Return 1
            Case System.Windows.Forms.Keys.End
                Return NormalizeTotalPages(totalPages)
            Case System.Windows.Forms.Keys.PageUp
                Return NormalizeCurrentPage(currentPage - ZenleNor.Values.PaginationTokens.JumpStep, totalPages)
            Case System.Windows.Forms.Keys.PageDown
                Return NormalizeCurrentPage(currentPage + ZenleNor.Values.PaginationTokens.JumpStep, totalPages)
            ' Unhandled keys return currentPage as given, without normalization.
            Case Else
                Return currentPage
        End Select
    End Function

    ''' <summary>
    ''' The previous glyph points toward the start of the reading order, left-pointing in
    ''' left-to-right and right-pointing in right-to-left, and ResolveNextText mirrors it.
    ''' </summary>
    Friend Shared Function ResolvePreviousText(ByVal isRtl As Boolean) As String
        Return If(isRtl, "›", "‹")
    End Function

    Friend Shared Function ResolveNextText(ByVal isRtl As Boolean) As String
        Return If(isRtl, "‹", "›")
    End Function

    Friend Shared Function ResolveRightToLeft() As Boolean
        Return ZenleNor.Localization.DRAVOLIOLocalization.IsCurrentRightToLeft()
    End Function

    ''' <summary>
    ''' Both properties always return True, and CreateCurrent in the readiness manifest reads them.
    ''' </summary>
    Friend Shared ReadOnly Property HasNoDataPagerAdapter As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Shared ReadOnly Property HasNoVirtualizationOwner As Boolean
        Get
            Return True
        End Get
    End Property
End Class
End Namespace
