' Holds one page's trimmed id, title, group and description, plus the action that fills a
' DRAVOLIOApplicationLayoutPageBuilder. It caches the filled builder until the cache is
' invalidated or found to hold a disposed control. The page host creates one per RegisterPage
' call, checks IsValid, and calls GetOrBuildPage during each layout pass.
Namespace ZenleNor.Application

    Friend NotInheritable Class DRAVOLIOApplicationPageRegistration

        Private ReadOnly _pageId As String
        Private ReadOnly _title As String
        Private ReadOnly _groupName As String
        Private ReadOnly _description As String
        Private ReadOnly _buildPage As Action(Of DRAVOLIOApplicationLayoutPageBuilder)
        Private _cachedPage As DRAVOLIOApplicationLayoutPageBuilder

        ''' <summary>
        ''' Null inputs become empty strings with surrounding whitespace removed, so the text
        ''' properties never return Nothing; the build action is stored as given and may be Nothing,
        ''' which IsValid reports.
        ''' </summary>
        Friend Sub New(ByVal pageId As String,
                       ByVal title As String,
                       ByVal groupName As String,
                       ByVal description As String,
                       ByVal buildPage As Action(Of DRAVOLIOApplicationLayoutPageBuilder))
            _pageId = NormalizePageId(pageId)
            _title = NormalizeText(title)
            _groupName = NormalizeText(groupName)
            _description = NormalizeText(description)
            _buildPage = buildPage
        End Sub

        Friend ReadOnly Property PageId As String
            Get
                Return _pageId
            End Get
        End Property

        Friend ReadOnly Property Title As String
            Get
                Return _title
            End Get
        End Property

        Friend ReadOnly Property GroupName As String
            Get
                Return _groupName
            End Get
        End Property

        Friend ReadOnly Property Description As String
            Get
                Return _description
            End Get
        End Property

        Friend ReadOnly Property IsValid As Boolean
            Get
                Return _pageId.Length > 0 AndAlso _title.Length > 0 AndAlso _buildPage IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Reuses the cached builder unless a control it collects is disposed; in that case the
        ''' build action runs again on a fresh builder. If the build action throws, the cache stays
        ''' empty, so the next call tries again.
        ''' </summary>
        Friend Function GetOrBuildPage() As DRAVOLIOApplicationLayoutPageBuilder
            If _cachedPage IsNot Nothing AndAlso ContainsDisposedControls(_cachedPage) Then
                _cachedPage = Nothing
            End If

            If _cachedPage Is Nothing Then
                Dim page = New DRAVOLIOApplicationLayoutPageBuilder()
                _buildPage(page)
                _cachedPage = page
            End If
            Return _cachedPage
        End Function

        ''' <summary>
        ''' Returns False for a null builder; otherwise it checks every control the builder collects
        ''' and stops at the first disposed one.
        ''' </summary>
        Friend Shared Function ContainsDisposedControls(ByVal page As DRAVOLIOApplicationLayoutPageBuilder) As Boolean
            If page Is Nothing Then Return False

            Dim controls As New List(Of ZenleNor.Controls.DRAVOLIOControlBase)()
            page.CollectControls(controls)
            For Each control In controls
                If control IsNot Nothing AndAlso control.IsDisposedInternal Then Return True
            Next

            Return False
        End Function

        Friend Sub InvalidateCachedPage()
            _cachedPage = Nothing
        End Sub

        ''' <summary>
        ''' Id and text are normalized the same way; the host's lookups additionally ignore case.
        ''' </summary>
        Friend Shared Function NormalizePageId(ByVal value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

        Friend Shared Function NormalizeText(ByVal value As String) As String
            Return (If(value, String.Empty)).Trim()
        End Function

    End Class

End Namespace
