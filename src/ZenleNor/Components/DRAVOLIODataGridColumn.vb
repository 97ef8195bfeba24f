' Defines the schema for one grid column: a key, header text, widths in DIPs, flags and formatting
' settings. Every setter normalizes its input and returns early when the stored value would not
' change. Otherwise it stores the value and raises Changed, with flags telling handlers whether
' the change affects projection, summary, both or neither. Column defaults for width and minimum
' width are picked once at construction from the key and header. Resize input goes through
' SetWidthDipFromResize, which updates the width silently. The companion event-args class carries
' the two flags.
Imports ZenleNor.Controls

Namespace ZenleNor.Components
    ''' <summary>
    ''' Public schema definition for <see cref="DRAVOLIODataGrid"/> columns.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODataGridColumn
        ''' <summary>
        ''' Stored trimmed and never empty; NormalizeKey substitutes "Column" for null or blank
        ''' input.
        ''' </summary>
        Private _key As String
        Private _headerText As String
        Private _widthDip As Single
        Private _minWidthDip As Single
        Private _isReadOnly As Boolean
        Private _isVisible As Boolean
        Private _textAlignment As DRAVOLIOHorizontalAlignment
        Private _valueTypeCode As TypeCode
        Private _formatString As String
        Private _canSort As Boolean
        Private _canResize As Boolean

        ''' <summary>
        ''' Sets every field directly rather than through the setters, so no Changed event is raised
        ''' during construction. Width defaults are resolved only here; later HeaderText changes do
        ''' not re-resolve them.
        ''' </summary>
        Public Sub New(key As String, headerText As String)
            _key = NormalizeKey(key)
            _headerText = If(headerText, String.Empty)
            _widthDip = ResolveDefaultWidthDip(_key, _headerText)
            _minWidthDip = ResolveDefaultMinWidthDip(_key, _headerText)
            _isVisible = True
            _textAlignment = DRAVOLIOHorizontalAlignment.Left
            _valueTypeCode = TypeCode.Empty
            _formatString = String.Empty
            _canSort = True
            _canResize = True
        End Sub

        Public ReadOnly Property Key As String
            Get
                Return _key
            End Get
        End Property

        ''' <summary>
        ''' Each raise carries AffectsProjection and AffectsSummary flags, chosen per property in
        ''' the setters below.
        ''' </summary>
        Friend Event Changed As EventHandler(Of DRAVOLIODataGridColumnChangedEventArgs)

        ''' <summary>
        ''' Comparison ignores case, so a value that differs from the current key only in letter
        ''' case leaves the key unchanged and raises nothing. Example: key "Price" and value " price
        ''' " gives no event.
        ''' </summary>
        Friend Sub SetResolvedKey(value As String)
            Dim normalized As String = NormalizeKey(value)
            If String.Equals(_key, normalized, StringComparison.OrdinalIgnoreCase) Then
                Return
            End If

            _key = normalized
            RaiseChanged(affectsProjection:=True, affectsSummary:=True)
        End Sub

        Public Property HeaderText As String
            Get
                Return _headerText
            End Get
            Set(value As String)
                ' Null becomes an empty string, but whitespace is kept, and the ordinal comparison
                ' makes a case-only change count as a change.
                Dim normalized As String = If(value, String.Empty)
                If String.Equals(_headerText, normalized, StringComparison.Ordinal) Then Return
                _headerText = normalized
                RaiseChanged(affectsProjection:=False, affectsSummary:=False)
            End Set
        End Property

        Public Property WidthDip As Single
            Get
                Return _widthDip
            End Get
            Set(value As Single)
                ' Non-finite or non-positive input falls back to 140; anything else is raised to
                ' at least MinWidthDip. Example: with MinWidthDip 56, setting 30 stores 56 and
                ' setting -5 stores 140.
                Dim normalized As Single =
                    If(
                        Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F,
                        140.0F,
                        Math.Max(Me.MinWidthDip, value)
                    )

                ' Tolerance avoids raising Changed for float noise below 0.0001 DIP.
                If Math.Abs(_widthDip - normalized) < 0.0001F Then Return
                _widthDip = normalized
                RaiseChanged(affectsProjection:=False, affectsSummary:=False)
            End Set
        End Property

        Public Property MinWidthDip As Single
            Get
                Return _minWidthDip
            End Get
            Set(value As Single)
                ' Invalid input falls back to 56, and valid input is floored at 24. Example: 10
                ' becomes 24.
                Dim normalized As Single =
                    If(
                        Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F,
                        56.0F,
                        Math.Max(24.0F, value)
                    )

                ' Keeps WidthDip >= MinWidthDip: raising the minimum above the current width
                ' widens the column too. Example: width 64 and new minimum 100 store 100 for both.
                Dim currentWidth As Single = _widthDip
                If currentWidth < normalized Then
                    currentWidth = normalized
                End If

                ' Returns only when neither the minimum nor the adjusted width would move.
                If Math.Abs(_minWidthDip - normalized) < 0.0001F AndAlso Math.Abs(_widthDip - currentWidth) < 0.0001F Then Return
                _minWidthDip = normalized
                _widthDip = currentWidth
                RaiseChanged(affectsProjection:=False, affectsSummary:=False)
            End Set
        End Property

        Public Property IsReadOnly As Boolean
            Get
                Return _isReadOnly
            End Get
            Set(value As Boolean)
                If _isReadOnly = value Then Return
                _isReadOnly = value
                RaiseChanged(affectsProjection:=False, affectsSummary:=False)
            End Set
        End Property

        Public Property IsVisible As Boolean
            Get
                Return _isVisible
            End Get
            Set(value As Boolean)
                If _isVisible = value Then Return
                _isVisible = value
                ' Visibility, value type, format string and key raise with both flags set, while
                ' CanSort sets only the projection flag and the remaining properties set neither.
                RaiseChanged(affectsProjection:=True, affectsSummary:=True)
            End Set
        End Property

        Public Property TextAlignment As DRAVOLIOHorizontalAlignment
            Get
                Return _textAlignment
            End Get
            Set(value As DRAVOLIOHorizontalAlignment)
                ' Any value other than Left, Center or Right, such as an undefined cast integer,
                ' is stored as Left.
                Dim normalized As DRAVOLIOHorizontalAlignment = NormalizeTextAlignment(value)
                If _textAlignment = normalized Then Return
                _textAlignment = normalized
                RaiseChanged(affectsProjection:=False, affectsSummary:=False)
            End Set
        End Property

        Public Property ValueTypeCode As TypeCode
            Get
                Return _valueTypeCode
            End Get
            Set(value As TypeCode)
                ' Codes outside the accepted list, such as Object or DBNull, collapse to Empty.
                Dim normalized As TypeCode = NormalizeValueTypeCode(value)
                If _valueTypeCode = normalized Then Return
                _valueTypeCode = normalized
                RaiseChanged(affectsProjection:=True, affectsSummary:=True)
            End Set
        End Property

        Public Property FormatString As String
            Get
                Return _formatString
            End Get
            Set(value As String)
                ' Trimmed before comparison, so "  N2 " and "N2" are treated as the same format.
                Dim normalized As String = If(value, String.Empty).Trim()
                If String.Equals(_formatString, normalized, StringComparison.Ordinal) Then Return
                _formatString = normalized
                RaiseChanged(affectsProjection:=True, affectsSummary:=True)
            End Set
        End Property

        Public Property CanSort As Boolean
            Get
                Return _canSort
            End Get
            Set(value As Boolean)
                If _canSort = value Then Return
                _canSort = value
                RaiseChanged(affectsProjection:=True, affectsSummary:=False)
            End Set
        End Property

        Public Property CanResize As Boolean
            Get
                Return _canResize
            End Get
            Set(value As Boolean)
                If _canResize = value Then Return
                _canResize = value
                RaiseChanged(affectsProjection:=False, affectsSummary:=False)
            End Set
        End Property

        ''' <summary>
        ''' Fluent helper; goes through the WidthDip setter, so it normalizes and raises Changed
        ''' like a direct assignment.
        ''' </summary>
        Public Function WithWidth(widthDip As Single) As DRAVOLIODataGridColumn
            Me.WidthDip = widthDip
            Return Me
        End Function

        ''' <summary>
        ''' Normalization and the change threshold come from DRAVOLIOResizeInteractionPolicy, with
        ''' 140 passed as a fallback width. Unlike the WidthDip setter, this path writes the field
        ''' without raising Changed; the Boolean result reports whether the width was updated.
        ''' </summary>
        Friend Function SetWidthDipFromResize(widthDip As Single) As Boolean
            Dim normalized As Single =
                DRAVOLIOResizeInteractionPolicy.NormalizeWidthDip(
                    widthDip,
                    Me.MinWidthDip,
                    140.0F
                )
            If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulWidthChange(_widthDip, normalized) Then
                Return False
            End If

            _widthDip = normalized
            Return True
        End Function

        ''' <summary>
        ''' Fluent helper; sets IsReadOnly through its setter, so Changed fires if the flag was
        ''' false.
        ''' </summary>
        Public Function ReadOnlyColumn() As DRAVOLIODataGridColumn
            Me.IsReadOnly = True
            Return Me
        End Function

        ''' <summary>
        ''' Key and header are trimmed and lowercased, then matched against identifier-like names.
        ''' Keys "id" or "index" and headers "id", "#" or "index" give a narrow 64; all others give
        ''' 140. Example: key " ID " becomes "id" and yields 64.
        ''' </summary>
        Private Shared Function ResolveDefaultWidthDip(key As String, headerText As String) As Single
            Dim normalizedKey As String = If(key, String.Empty).Trim().ToLowerInvariant()
            Dim normalizedHeader As String = If(headerText, String.Empty).Trim().ToLowerInvariant()
            If String.Equals(normalizedKey, "id", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedHeader, "id", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedHeader, "#", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedKey, "index", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedHeader, "index", StringComparison.OrdinalIgnoreCase) Then
                Return 64.0F
            End If

            Return 140.0F
        End Function

        ''' <summary>
        ''' Uses the same matching as ResolveDefaultWidthDip, returning 44 for identifier-like
        ''' columns and 56 otherwise.
        ''' </summary>
        Private Shared Function ResolveDefaultMinWidthDip(key As String, headerText As String) As Single
            Dim normalizedKey As String = If(key, String.Empty).Trim().ToLowerInvariant()
            Dim normalizedHeader As String = If(headerText, String.Empty).Trim().ToLowerInvariant()
            If String.Equals(normalizedKey, "id", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedHeader, "id", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedHeader, "#", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedKey, "index", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(normalizedHeader, "index", StringComparison.OrdinalIgnoreCase) Then
                Return 44.0F
            End If

            Return 56.0F
        End Function

        ''' <summary>
        ''' Shared by rows and event args so that every lookup uses the same key form. Example: "
        ''' Price " becomes "Price", and null or "   " becomes "Column".
        ''' </summary>
        Friend Shared Function NormalizeKey(value As String) As String
            Dim normalized As String = If(value, String.Empty).Trim()
            If normalized.Length = 0 Then Return "Column"
            Return normalized
        End Function

        Private Shared Function NormalizeTextAlignment(value As DRAVOLIOHorizontalAlignment) As DRAVOLIOHorizontalAlignment
            Select Case value
                Case DRAVOLIOHorizontalAlignment.Left, DRAVOLIOHorizontalAlignment.Center, DRAVOLIOHorizontalAlignment.Right
                    Return value
                Case Else
                    Return DRAVOLIOHorizontalAlignment.Left
            End Select
        End Function

        Private Shared Function NormalizeValueTypeCode(value As TypeCode) As TypeCode
            Select Case value
                Case TypeCode.Empty,
                     TypeCode.Boolean,
                     TypeCode.Char,
                     TypeCode.SByte,
                     TypeCode.Byte,
                     TypeCode.Int16,
                     TypeCode.UInt16,
                     TypeCode.Int32,
                     TypeCode.UInt32,
                     TypeCode.Int64,
                     TypeCode.UInt64,
                     TypeCode.Single,
                     TypeCode.Double,
                     TypeCode.Decimal,
                     TypeCode.DateTime,
                     TypeCode.String
                    Return value
                Case Else
                    Return TypeCode.Empty
            End Select
        End Function

        ''' <summary>
        ''' Allocates new args for each raise; the RaiseEvent does nothing when no handler is
        ''' attached.
        ''' </summary>
        Private Sub RaiseChanged(affectsProjection As Boolean, affectsSummary As Boolean)
            RaiseEvent Changed(Me, New DRAVOLIODataGridColumnChangedEventArgs(affectsProjection, affectsSummary))
        End Sub

    End Class

    ''' <summary>
    ''' Immutable flags passed with Changed; the setters above choose which of them apply to each
    ''' property.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIODataGridColumnChangedEventArgs
        Inherits EventArgs

        Friend Sub New(affectsProjection As Boolean, affectsSummary As Boolean)
            Me.AffectsProjection = affectsProjection
            Me.AffectsSummary = affectsSummary
        End Sub

        Friend ReadOnly Property AffectsProjection As Boolean
        Friend ReadOnly Property AffectsSummary As Boolean
    End Class
End Namespace
