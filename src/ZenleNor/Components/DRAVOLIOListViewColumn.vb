' Holds one list view column's header text, widths, visibility, fill weight, sortability and text
' alignment, and reports changes to the view it is attached to. Every public setter first
' normalizes its input, then exits early when the value did not change. It then tells the owner
' either that the column looks different (text, sortable, alignment) or that layout changed
' (width, minimum width, visibility, fill weight). Until AttachOwner has been called, changes are
' stored without any notification. The two Friend resize setters change width or weight without
' notifying the owner and return whether anything changed, leaving redraw to the caller.
Option Strict On
Option Explicit On

Imports ZenleNor.Components

Namespace ZenleNor.Components

    Public NotInheritable Class DRAVOLIOListViewColumn

        Private _text As String = String.Empty
        ''' <summary>
        ''' Default width; 120 is also the fallback that the WidthDip setter and the resize path use
        ''' for unusable widths.
        ''' </summary>
        Private _widthDip As Single = 120.0F
        ''' <summary>
        ''' Default minimum; the MinWidthDip setter floors any later value at 24, but this initial
        ''' 60 is used as is.
        ''' </summary>
        Private _minWidthDip As Single = 60.0F
        Private _visible As Boolean = True
        Private _fillWeight As Single = 0.0F
        Private _sortable As Boolean = True
        Private _textAlign As DRAVOLIOListViewColumnTextAlign = DRAVOLIOListViewColumnTextAlign.Left

        ''' <summary>
        ''' Set only through AttachOwner; while Nothing, every notification below is skipped.
        ''' </summary>
        Private _ownerView As DRAVOLIOListView = Nothing

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Goes through the WidthDip setter so the width is validated and clamped; no owner is
        ''' attached yet, so nothing is notified. For example, New("Name", 40) gives width 60 under
        ''' the default minimum.
        ''' </summary>
        Public Sub New(text As String, widthDip As Single)
            _text = If(text, String.Empty)
            Me.WidthDip = widthDip
        End Sub

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                Dim normalized As String = If(value, String.Empty)
                ' Ordinal comparison, so a change in letter case alone still counts as a change
                ' and notifies.
                If String.Equals(_text, normalized, StringComparison.Ordinal) Then
                    Exit Property
                End If

                _text = normalized
                NotifyOwnerVisualChanged()
            End Set
        End Property

        Public Property WidthDip As Single
            Get
                Return _widthDip
            End Get
            Set(value As Single)
                Dim normalized As Single = value
                ' NaN, infinite, zero or negative widths fall back to 120 before the minimum
                ' clamp. For example, -5 becomes 120, while 30 becomes 60 under the default
                ' minimum.
                If Single.IsNaN(normalized) OrElse Single.IsInfinity(normalized) OrElse normalized <= 0.0F Then
                    normalized = 120.0F
                End If

                If normalized < _minWidthDip Then
                    normalized = _minWidthDip
                End If

                ' A tolerance of 0.0001 keeps float noise from raising layout notifications.
                If Math.Abs(_widthDip - normalized) < 0.0001F Then
                    Exit Property
                End If

                _widthDip = normalized
                NotifyOwnerLayoutChanged()
            End Set
        End Property

        Public Property MinWidthDip As Single
            Get
                Return _minWidthDip
            End Get
            Set(value As Single)
                Dim normalized As Single = value
                ' Minimum width never goes below 24; for example, 10 or NaN both become 24.
                If Single.IsNaN(normalized) OrElse Single.IsInfinity(normalized) OrElse normalized < 24.0F Then
                    normalized = 24.0F
                End If

                ' Exits only when the minimum is unchanged and the width already meets it, so
                ' setting the same minimum still re-applies the width clamp if needed.
                If Math.Abs(_minWidthDip - normalized) < 0.0001F AndAlso _widthDip >= normalized Then
                    Exit Property
                End If

                _minWidthDip = normalized
                ' Raising the minimum pulls the width up with it: minimum 200 with width 120
                ' leaves width 200. The field is written directly, so only the single layout
                ' notification below is raised.
                If _widthDip < _minWidthDip Then
                    _widthDip = _minWidthDip
                End If

                NotifyOwnerLayoutChanged()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                If _visible = value Then
                    Exit Property
                End If

                _visible = value
                NotifyOwnerLayoutChanged()
            End Set
        End Property

        ' 보이는 열 총폭이 뷰 폭보다 작을 때 남는 공간을 분배하는 weight
        Public Property FillWeight As Single
            Get
                Return _fillWeight
            End Get
            Set(value As Single)
                Dim normalized As Single = value
                ' NaN, infinite or negative weights become 0.
                If Single.IsNaN(normalized) OrElse Single.IsInfinity(normalized) OrElse normalized < 0.0F Then
                    normalized = 0.0F
                End If

                If Math.Abs(_fillWeight - normalized) < 0.0001F Then
                    Exit Property
                End If

                _fillWeight = normalized
                NotifyOwnerLayoutChanged()
            End Set
        End Property

        ''' <summary>
        ''' Sortability is reported as a visual change, not a layout change.
        ''' </summary>
        Public Property Sortable As Boolean
            Get
                Return _sortable
            End Get
            Set(value As Boolean)
                If _sortable = value Then
                    Exit Property
                End If

                _sortable = value
                NotifyOwnerVisualChanged()
            End Set
        End Property

        Public Property TextAlign As DRAVOLIOListViewColumnTextAlign
            Get
                Return _textAlign
            End Get
            Set(value As DRAVOLIOListViewColumnTextAlign)
                If _textAlign = value Then
                    Exit Property
                End If

                _textAlign = value
                NotifyOwnerVisualChanged()
            End Set
        End Property

        ''' <summary>
        ''' Replaces any previous owner without telling it; passing Nothing makes later changes
        ''' silent.
        ''' </summary>
        Friend Sub AttachOwner(owner As DRAVOLIOListView)
            _ownerView = owner
        End Sub

        ''' <summary>
        ''' Resize path: normalization and the change test are delegated to
        ''' DRAVOLIOResizeInteractionPolicy, given the current minimum and the same 120 fallback. No
        ''' owner notification is raised; the Boolean tells the caller whether the width actually
        ''' changed.
        ''' </summary>
        Friend Function SetWidthDipFromResize(value As Single) As Boolean
            Dim normalized As Single = DRAVOLIOResizeInteractionPolicy.NormalizeWidthDip(value, _minWidthDip, 120.0F)
            If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulWidthChange(_widthDip, normalized) Then
                Return False
            End If

            _widthDip = normalized
            Return True
        End Function

        ''' <summary>
        ''' Same sanitizing as the FillWeight setter, but the change test uses the policy's ratio
        ''' check instead of the fixed tolerance, and no owner notification is raised.
        ''' </summary>
        Friend Function SetFillWeightFromResize(value As Single) As Boolean

            Dim normalized As Single = value

            If Single.IsNaN(normalized) OrElse Single.IsInfinity(normalized) OrElse normalized < 0.0F Then

                normalized = 0.0F

            End If

            If Not DRAVOLIOResizeInteractionPolicy.HasMeaningfulRatioChange(_fillWeight, normalized) Then

                Return False

            End If

            _fillWeight = normalized

            Return True

        End Function

        ''' <summary>
        ''' Both notifiers do nothing when no owner is attached.
        ''' </summary>
        Private Sub NotifyOwnerVisualChanged()
            If _ownerView Is Nothing Then
                Return
            End If

            _ownerView.NotifyColumnVisualChanged(Me)
        End Sub

        Private Sub NotifyOwnerLayoutChanged()
            If _ownerView Is Nothing Then
                Return
            End If

            _ownerView.NotifyColumnLayoutChanged(Me)
        End Sub

    End Class

End Namespace
