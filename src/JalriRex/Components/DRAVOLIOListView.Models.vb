' Defines the column and item models used by the list view. The property setters of a column clamp
' their values: MinWidthDip is at least 24, WidthDip is positive and no smaller than the minimum,
' and FillWeight is not negative, which the layout engine relies on. An item holds its main text
' and a list of sub-items, and GetCellText maps column 0 to Text and column n to sub-item n-1. The
' GroupHeader kind forces Enabled and IsFolder off, and IsSelectable requires the Normal kind and
' enabled, which the hit-test service checks. The With/As methods change the item itself and
' return it for chaining.
Option Strict On
Option Explicit On
Option Infer Off

Namespace JalriRex.Components

    Public NotInheritable Class DRAVOLIOListViewColumn
        Private _text As String = String.Empty
        Private _widthDip As Single = 120.0F
        Private _minWidthDip As Single = 60.0F
        Private _visible As Boolean = True
        ''' <summary>
        ''' A weight of 0 keeps the column at its own width, and a positive weight makes it share
        ''' leftover space in proportion to the weight.
        ''' </summary>
        Private _fillWeight As Single = 0.0F
        Private _sortable As Boolean = True
        Private _textAlign As DRAVOLIOListViewColumnTextAlign = DRAVOLIOListViewColumnTextAlign.Left

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, String.Empty)
            End Set
        End Property

        Public Property WidthDip As Single
            Get
                Return _widthDip
            End Get
            Set(value As Single)
                ' Invalid or non-positive values fall back to 120, and the result is then raised
                ' to the minimum. For example, with a minimum of 60, setting 40 stores 60 and
                ' setting -5 stores 120.
                Dim v As Single = value
                If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v <= 0.0F Then
                    v = 120.0F
                End If
                If v < _minWidthDip Then v = _minWidthDip
                _widthDip = v
            End Set
        End Property

        Public Property MinWidthDip As Single
            Get
                Return _minWidthDip
            End Get
            Set(value As Single)
                Dim v As Single = value
                ' The minimum is floored at 24 and pushes the width up when needed. For example,
                ' with width 50, setting the minimum to 80 makes the width 80, while lowering the
                ' minimum never shrinks the width.
                If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 24.0F Then
                    v = 24.0F
                End If
                _minWidthDip = v
                If _widthDip < _minWidthDip Then _widthDip = _minWidthDip
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
            End Set
        End Property

        Public Property FillWeight As Single
            Get
                Return _fillWeight
            End Get
            Set(value As Single)
                Dim v As Single = value
                ' NaN, infinite or negative weights become 0, which turns the column into a fixed
                ' one.
                If Single.IsNaN(v) OrElse Single.IsInfinity(v) OrElse v < 0.0F Then
                    v = 0.0F
                End If
                _fillWeight = v
            End Set
        End Property

        Public Property Sortable As Boolean
            Get
                Return _sortable
            End Get
            Set(value As Boolean)
                _sortable = value
            End Set
        End Property

        Public Property TextAlign As DRAVOLIOListViewColumnTextAlign
            Get
                Return _textAlign
            End Get
            Set(value As DRAVOLIOListViewColumnTextAlign)
                _textAlign = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(text As String, widthDip As Single)
            _text = If(text, String.Empty)
            _widthDip = widthDip
        End Sub

    End Class

    Public NotInheritable Class DRAVOLIOListViewItem
        Private _text As String = String.Empty
        Private _tag As Object = Nothing
        Private _enabled As Boolean = True
        Private _isFolder As Boolean = False
        Private _kind As DRAVOLIOListViewItemKind = DRAVOLIOListViewItemKind.Normal
        ''' <summary>
        ''' The list belongs to the item, and outside code only sees it read-only, replacing its
        ''' contents through SetSubItems.
        ''' </summary>
        Private ReadOnly _subItems As New List(Of String)()

        Public Property Kind As DRAVOLIOListViewItemKind
            Get
                Return _kind
            End Get
            Set(value As DRAVOLIOListViewItemKind)
                ' Switching to GroupHeader clears Enabled and IsFolder, but switching back to
                ' another kind does not restore them.
                _kind = value
                If _kind = DRAVOLIOListViewItemKind.GroupHeader Then
                    _enabled = False
                    _isFolder = False
                End If
            End Set
        End Property

        Public ReadOnly Property IsGroupHeader As Boolean
            Get
                Return _kind = DRAVOLIOListViewItemKind.GroupHeader
            End Get
        End Property

        Public ReadOnly Property IsSelectable As Boolean
            Get
                ' Group headers and disabled items are both unselectable.
                Return (_kind = DRAVOLIOListViewItemKind.Normal) AndAlso _enabled
            End Get
        End Property

        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, String.Empty)
            End Set
        End Property

        Public Property Tag As Object
            Get
                Return _tag
            End Get
            Set(value As Object)
                _tag = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return _enabled
            End Get
            Set(value As Boolean)
                _enabled = value
                ' A group header stays disabled whatever value is assigned.
                If _kind = DRAVOLIOListViewItemKind.GroupHeader Then
                    _enabled = False
                End If
            End Set
        End Property

        Public Property IsFolder As Boolean
            Get
                Return _isFolder
            End Get
            Set(value As Boolean)
                _isFolder = value
                ' A group header can never be marked as a folder.
                If _kind = DRAVOLIOListViewItemKind.GroupHeader Then
                    _isFolder = False
                End If
            End Set
        End Property

        Public ReadOnly Property SubItems As IReadOnlyList(Of String)
            Get
                Return _subItems
            End Get
        End Property

        ''' <summary>
        ''' Replaces the whole list. A null sequence leaves it empty, and null entries are stored as
        ''' empty strings.
        ''' </summary>
        Public Sub SetSubItems(values As IEnumerable(Of String))
            _subItems.Clear()

            If values IsNot Nothing Then
                For Each v As String In values
                    _subItems.Add(If(v, String.Empty))
                Next
            End If
        End Sub

        Public Function GetCellText(columnIndex As Integer) As String
            ' Column 0 (or a negative index) gives Text, column 2 gives SubItems(1), and a column
            ' past the end gives an empty string.
            If columnIndex <= 0 Then Return _text
            Dim secondaryIndex As Integer = columnIndex - 1
            If secondaryIndex < 0 OrElse secondaryIndex >= _subItems.Count Then Return String.Empty
            Return If(_subItems(secondaryIndex), String.Empty)
        End Function

        Public Shared Function Create(text As String) As DRAVOLIOListViewItem
            Return New DRAVOLIOListViewItem(text)
        End Function

        Public Shared Function GroupHeader(text As String) As DRAVOLIOListViewItem
            Return CreateGroupHeader(text)
        End Function

        ''' <summary>
        ''' Like the other fluent methods, this changes this instance and returns it rather than a
        ''' copy.
        ''' </summary>
        Public Function WithText(text As String) As DRAVOLIOListViewItem
            Me.Text = If(text, String.Empty)
            Return Me
        End Function

        Public Function WithTag(value As Object) As DRAVOLIOListViewItem
            Me.Tag = value
            Return Me
        End Function

        Public Function WithSubItems(values As IEnumerable(Of String)) As DRAVOLIOListViewItem
            SetSubItems(values)
            Return Me
        End Function

        ''' <summary>
        ''' The IsFolder setter ignores this for group headers.
        ''' </summary>
        Public Function AsFolder(Optional value As Boolean = True) As DRAVOLIOListViewItem
            Me.IsFolder = value
            Return Me
        End Function

        Public Function AsFile() As DRAVOLIOListViewItem
            Me.IsFolder = False
            Return Me
        End Function

        Public Function EnabledItem(Optional value As Boolean = True) As DRAVOLIOListViewItem
            Me.Enabled = value
            Return Me
        End Function

        Public Function DisabledItem() As DRAVOLIOListViewItem
            Me.Enabled = False
            Return Me
        End Function

        Public Sub New()
        End Sub

        Public Sub New(text As String)
            _text = If(text, String.Empty)
        End Sub

        Public Overrides Function ToString() As String
            Return _text
        End Function

        ''' <summary>
        ''' Kind is set first in the initializer, and its setter already turns Enabled and IsFolder
        ''' off.
        ''' </summary>
        Public Shared Function CreateGroupHeader(text As String) As DRAVOLIOListViewItem
            Return New DRAVOLIOListViewItem(text) With {
                .Kind = DRAVOLIOListViewItemKind.GroupHeader,
                .Enabled = False,
                .IsFolder = False
            }
        End Function

    End Class

End Namespace
