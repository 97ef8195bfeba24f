' Gathers the tree grid's stateless helpers: text and key normalization, index clamping and
' scrolling, right-to-left and summary text, theme colour lookup with fixed fallbacks, and
' reflection probes of the DRAVOLIOTreeGrid type. The text helpers share NormalizeText's trim,
' whitespace flattening and length cap, and differ only in fallback and cap. The probes inspect
' the control's declared shape, member names and member types rather than any running instance, so
' their answers change only when that declaration changes. Several probes are called by the
' readiness manifest. The class cannot be instantiated.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Reflection
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components
''' <summary>
''' Internal policy service for the Tree grid.
''' It centralizes text hygiene, accessibility, readiness checks, policy helpers,
''' and theme-aware non-ARGB color ownership for the tree-grid/readiness domain.
''' </summary>
Friend NotInheritable Class DRAVOLIOTreeGridPolicy
    Private Sub New()
    End Sub

    Friend Shared Function NormalizeTitle(value As String) As String
        ' The result is at most 96 characters, and this check guarantees the title is never empty.
        Dim text As String = NormalizeText(value, "Tree grid", 96)
        If text.Length = 0 Then
            Return "Tree grid"
        End If

        Return text
    End Function

    Friend Shared Function NormalizeColumnHeader(value As String) As String
        Return NormalizeText(value, "Column", 72)
    End Function

    Friend Shared Function NormalizeRowLabel(value As String) As String
        Return NormalizeText(value, "Untitled row", 96)
    End Function

    ''' <summary>
    ''' The fallback here is empty, so blank or null cell text stays empty instead of getting a
    ''' placeholder.
    ''' </summary>
    Friend Shared Function NormalizeCellText(value As String) As String
        Return NormalizeText(value, String.Empty, 96)
    End Function

    ''' <summary>
    ''' Keys get the same trim and control-character flattening as text, but no space collapsing and
    ''' a 64-character cap. A blank value becomes prefix plus a 1-based index: blank with prefix row
    ''' and index 0 gives row1, and a null prefix with index 3 gives 3.
    ''' </summary>
    Friend Shared Function NormalizeKey(value As String, fallbackPrefix As String, fallbackIndex As Integer) As String
        Dim text As String = If(value, String.Empty).Trim()
        If text.Length = 0 Then
            text = If(fallbackPrefix, String.Empty) & Math.Max(1, fallbackIndex).ToString(CultureInfo.InvariantCulture)
        End If
        ' Replacement runs after the trim, so embedded breaks become spaces and a key cut at 64
        ' characters may end in a space.
        text = text.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
        If text.Length > 64 Then
            text = text.Substring(0, 64)
        End If
        Return text
    End Function

    Friend Shared Function NormalizeText(value As String, fallback As String, maxLength As Integer) As String
        ' The fallback also passes through flattening and the cap. Spaces, A, CR, LF, tab, B,
        ' spaces trims to A, CR, LF, tab, B, which becomes A, three spaces, B, and the loop
        ' reduces that to A B.
        Dim text As String = If(value, String.Empty).Trim()
        If text.Length = 0 Then
            text = If(fallback, String.Empty)
        End If
        text = text.Replace(ControlChars.Cr, " "c).Replace(ControlChars.Lf, " "c).Replace(ControlChars.Tab, " "c)
        ' Each pass shortens runs of spaces, so the loop repeats until no double space remains; a
        ' run of four needs two passes.
        Do While text.Contains("  ")
            text = text.Replace("  ", " ")
        Loop
        ' A maxLength of zero or less disables the cap.
        If maxLength > 0 AndAlso text.Length > maxLength Then
            text = text.Substring(0, maxLength)
        End If
        Return text
    End Function

    ''' <summary>
    ''' Keeps weights between 0.25 and 4, so 0.1 gives 0.25 and 5 gives 4. NaN and both infinities
    ''' return the neutral 1 instead of a bound, so positive infinity also gives 1.
    ''' </summary>
    Friend Shared Function NormalizeWidthWeight(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
            Return 1.0F
        ElseIf value < 0.25F Then
            Return 0.25F
        ElseIf value > 4.0F Then
            Return 4.0F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Returns -1 for an empty or negative count to mark that no valid index exists. Otherwise it
    ''' clamps into range: (-5, 10) gives 0 and (12, 10) gives 9.
    ''' </summary>
    Friend Shared Function ClampIndex(index As Integer, count As Integer) As Integer
        If count <= 0 Then
            Return -1
        End If

        If index < 0 Then
            Return 0
        End If

        If index >= count Then
            Return count - 1
        End If

        Return index
    End Function

    ''' <summary>
    ''' Computes a top row index that keeps the selection inside a window of
    ''' TreeGridTokens.MaxVisibleRows rows out of visibleRowCount total. The current top is first
    ''' clamped to 0..maxTopIndex, then moved only if the selection lies outside the window. If the
    ''' token were 10 with 25 rows, maxTopIndex is 15. Selecting 18 from top 3 gives 18 - 10 + 1 =
    ''' 9, making row 18 the last visible row. Selecting 1 gives top 1, and a negative selection
    ''' keeps the clamped top.
    ''' </summary>
    Friend Shared Function EnsureVisibleRowIndex(selectedIndex As Integer,
                                                 currentTopIndex As Integer,
                                                 visibleRowCount As Integer) As Integer
        If visibleRowCount <= 0 Then
            Return 0
        End If

        Dim maxTopIndex As Integer = Math.Max(0, visibleRowCount - TreeGridTokens.MaxVisibleRows)
        Dim top As Integer = Math.Max(0, Math.Min(currentTopIndex, maxTopIndex))
        If selectedIndex < 0 Then
            Return top
        End If

        If selectedIndex < top Then
            Return Math.Max(0, selectedIndex)
        End If

        If selectedIndex >= top + TreeGridTokens.MaxVisibleRows Then
            Return Math.Max(0, Math.Min(maxTopIndex, selectedIndex - TreeGridTokens.MaxVisibleRows + 1))
        End If

        Return top
    End Function

    ''' <summary>
    ''' Resolves the right-to-left policy for the current culture. This keeps RTL policy outside drawing code.
    ''' </summary>
    Friend Shared Function ResolveRightToLeft() As Boolean
        ' Any localization failure is passed to the exception silencer and treated as
        ' left-to-right.
        Try
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, "DRAVOLIOTreeGridPolicy.ResolveRightToLeft", "ResolveRightToLeft", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Data\TreeGrid\DRAVOLIOTreeGridPolicy.vb", 100)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces text such as 1 row • 3 columns • 5 visible. Counts use current-culture digits, and
    ''' only exactly 1 is singular, so 0 reads 0 rows; the visible part is never pluralized.
    ''' </summary>
    Friend Shared Function BuildSummary(rowCount As Integer,
                                        columnCount As Integer,
                                        visibleRowCount As Integer) As String
        Dim rowsText As String = If(rowCount = 1, "1 row", rowCount.ToString(CultureInfo.CurrentCulture) & " rows")
        Dim columnsText As String = If(columnCount = 1,
                                       "1 column",
                                       columnCount.ToString(CultureInfo.CurrentCulture) & " columns")
        Dim visibleText As String = visibleRowCount.ToString(CultureInfo.CurrentCulture) & " visible"
        Return rowsText & " • " & columnsText & " • " & visibleText
    End Function

    ''' <summary>
    ''' Brand primary wins over the semantic Info colour; with no context, or neither theme, the
    ''' fixed built-in colour is returned.
    ''' </summary>
    Friend Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
            Return ctx.BrandTheme.BrandPrimary
        ElseIf ctx IsNot Nothing AndAlso ctx.SemanticTheme IsNot Nothing Then
            Return ctx.SemanticTheme.Info
        Else
            Return New SKColor(&H40, &H84, &HF6)
        End If
    End Function

    ''' <summary>
    ''' This and the muted variant apply the token alpha to both the themed colour and the library
    ''' default, so transparency does not depend on whether a theme is present.
    ''' </summary>
    Friend Shared Function ResolvePrimaryTextColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.PrimaryText.WithAlpha(TreeGridTokens.TextAlpha)
        End If

        Return ZenleNor.Values.Color.Text.Primary.WithAlpha(TreeGridTokens.TextAlpha)
    End Function

    Friend Shared Function ResolveMutedTextColor(ctx As JalriRexContext) As SKColor
        If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
            Return ctx.TextColorTheme.SecondaryText.WithAlpha(TreeGridTokens.MutedTextAlpha)
        End If

        Return ZenleNor.Values.Color.Text.Secondary.WithAlpha(TreeGridTokens.MutedTextAlpha)
    End Function

    ''' <summary>
    ''' Requires a public sealed class that derives from DRAVOLIOControlBase and implements both layout
    ''' contracts. Any change to that shape makes the readiness manifest report incomplete evidence.
    ''' </summary>
    Friend Shared Function HasOfficialVisualSurface() As Boolean
        ' IsAssignableFrom also accepts an indirect base class or an interface inherited through a
        ' base.
        Dim controlType As Type = GetType(DRAVOLIOTreeGrid)
        Return controlType.IsPublic AndAlso
               controlType.IsClass AndAlso
               controlType.IsSealed AndAlso
               GetType(DRAVOLIOControlBase).IsAssignableFrom(controlType) AndAlso
               GetType(IMASLayoutParticipant).IsAssignableFrom(controlType) AndAlso
               GetType(IMASIntrinsicSizeContract).IsAssignableFrom(controlType)
    End Function

    ''' <summary>
    ''' Only non-public instance members are looked up, by exact name; renaming any of the three
    ''' fields or the method turns this evidence false.
    ''' </summary>
    Friend Shared Function HasCachedProjectionPath() As Boolean
        Dim controlType As Type = GetType(DRAVOLIOTreeGrid)
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic
        Return controlType.GetField("_visibleRowsCache", flags) IsNot Nothing AndAlso
               controlType.GetField("_treeRevision", flags) IsNot Nothing AndAlso
               controlType.GetField("_visibleRowsCacheRevision", flags) IsNot Nothing AndAlso
               controlType.GetMethod("InvalidateTreeProjection", flags) IsNot Nothing
    End Function

    Friend Shared Function HasNoStoragePath() As Boolean
        ' The exclusion probes match substrings ignoring case, so any member whose name or type
        ' contains a token counts; a property named ClientBounds trips the Client token.
        Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), {"Storage", "Repository", "Database", "Directory", "FileStream"})
    End Function

    Friend Shared Function HasNoExternalProviderPath() As Boolean
        Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), {"ExternalProvider", "RemoteProvider", "DataProvider", "Client"})
    End Function

    Friend Shared Function HasNoBindingEnginePath() As Boolean
        Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), {"Binding", "Binder", "ViewModel"})
    End Function

    Friend Shared Function HasNoTreeViewDataGridWrapperPath() As Boolean
        Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), {"TreeView", "DataGridView", "DataGrid"})
    End Function

    Friend Shared Function HasNoVirtualizationEnginePath() As Boolean
        Return Not HasForbiddenMember(GetType(DRAVOLIOTreeGrid), {"Virtualization", "Virtualizer", "RealizationRange", "RecyclePool"})
    End Function

    Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
        Return OverridesPointerFocusPolicy(GetType(DRAVOLIOTreeGrid))
    End Function

    ''' <summary>
    ''' Scans fields, properties and methods, static or instance, of any visibility. Without
    ''' DeclaredOnly, inherited public and protected members are included. Each member's name and
    ''' the full name of its field, property or return type are tested.
    ''' </summary>
    Private Shared Function HasForbiddenMember(type As Type, ParamArray tokens() As String) As Boolean
        If type Is Nothing OrElse tokens Is Nothing Then Return False
        For Each field As FieldInfo In type.GetFields(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            ' FullName is null for generic parameter types; ContainsAny treats null as empty, so
            ' such members never match by type.
            If ContainsAny(field.Name, tokens) OrElse ContainsAny(field.FieldType.FullName, tokens) Then Return True
        Next
        For Each [property] As PropertyInfo In type.GetProperties(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            If ContainsAny([property].Name, tokens) OrElse ContainsAny([property].PropertyType.FullName, tokens) Then Return True
        Next
        For Each method As MethodInfo In type.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
            ' Property accessors are special-name methods and are skipped here, since the property
            ' loop already tests their properties.
            If method.IsSpecialName Then Continue For
            If ContainsAny(method.Name, tokens) OrElse ContainsAny(method.ReturnType.FullName, tokens) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' True only when DRAVOLIOTreeGrid itself declares a non-public instance WantsPointerFocus that
    ''' returns Boolean. An inherited one does not count.
    ''' </summary>
    Private Shared Function OverridesPointerFocusPolicy(type As Type) As Boolean
        If type Is Nothing Then Return False
        Dim method As MethodInfo = type.GetMethod("WantsPointerFocus", BindingFlags.Instance Or BindingFlags.NonPublic)
        Return method IsNot Nothing AndAlso method.DeclaringType Is type AndAlso method.ReturnType Is GetType(Boolean)
    End Function

    ''' <summary>
    ''' Null or empty tokens are skipped and a null value is searched as empty, so neither ever
    ''' produces a match.
    ''' </summary>
    Private Shared Function ContainsAny(value As String, tokens As IEnumerable(Of String)) As Boolean
        Dim source As String = If(value, String.Empty)
        For Each token As String In tokens
            If token IsNot Nothing AndAlso token.Length > 0 AndAlso source.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
End Namespace
