' Applies one surface material key to an application window, its tooltip service and a set of
' registered controls in a single call. Controls are collected through fluent Register methods
' that skip null and already-listed items. Apply normalizes the key, records it, pushes it to the
' window, the tooltips and every registered control, then refreshes the window. The recorded key
' is also the material used for toast options created later.
Imports ZenleNor.Components
Imports ZenleNor.Controls

Namespace ZenleNor.Application

    Public NotInheritable Class DRAVOLIOApplicationSurfaceMaterialScope

        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private ReadOnly _topBars As New List(Of DRAVOLIOTopBarComponent)()
        Private ReadOnly _toolbars As New List(Of DRAVOLIOToolbar)()
        Private ReadOnly _groupBoxes As New List(Of DRAVOLIOGroupBox)()
        Private ReadOnly _progressBars As New List(Of DRAVOLIOProgressBar)()
        Private ReadOnly _operationProgressBoxes As New List(Of DRAVOLIOOperationProgressBox)()
        Private ReadOnly _cards As New List(Of DRAVOLIOCard)()
        ''' <summary>
        ''' Starts as "auto" and changes only in Apply, so CreateToastOptions uses "auto" until the
        ''' first Apply.
        ''' </summary>
        Private _currentMaterialKey As String = "auto"

        Friend Sub New(window As DRAVOLIOApplicationWindow)
            If window Is Nothing Then Throw New ArgumentNullException(NameOf(window))
            _window = window
        End Sub

        Public ReadOnly Property CurrentMaterialKey As String
            Get
                Return _currentMaterialKey
            End Get
        End Property

        ''' <summary>
        ''' Registration only records the control; a control added after Apply keeps its old
        ''' material until Apply is called again.
        ''' </summary>
        Public Function RegisterTopBar(topBar As DRAVOLIOTopBarComponent) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_topBars, topBar)
            Return Me
        End Function

        Public Function RegisterToolbar(toolbar As DRAVOLIOToolbar) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_toolbars, toolbar)
            Return Me
        End Function

        Public Function RegisterGroupBox(groupBox As DRAVOLIOGroupBox) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_groupBoxes, groupBox)
            Return Me
        End Function

        Public Function RegisterProgressBar(progressBar As DRAVOLIOProgressBar) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_progressBars, progressBar)
            Return Me
        End Function

        Public Function RegisterOperationProgressBox(progressBox As DRAVOLIOOperationProgressBox) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_operationProgressBoxes, progressBox)
            Return Me
        End Function

        Public Function RegisterCard(card As DRAVOLIOCard) As DRAVOLIOApplicationSurfaceMaterialScope
            AddUnique(_cards, card)
            Return Me
        End Function

        Public Function Apply(materialKey As String) As DRAVOLIOApplicationSurfaceMaterialScope
            ' The normalized key, not the caller's raw value, is stored and sent everywhere, so
            ' all targets and CurrentMaterialKey agree.
            Dim normalized = DRAVOLIOApplicationSurfaceMaterialGateway.NormalizeMaterialKey(materialKey)
            _currentMaterialKey = normalized
            _window.SurfaceMaterial = normalized
            _window.WithSurfaceMaterial(normalized)
            ' The tooltip service gets both the property and the fluent setter, matching how the
            ' window itself is updated just above.
            _window.Services.Tooltips.SurfaceMaterial = normalized
            _window.Services.Tooltips.WithSurfaceMaterial(normalized)

            For Each topBar As DRAVOLIOTopBarComponent In _topBars
                If topBar IsNot Nothing Then topBar.WithSurfaceMaterial(normalized)
            Next

            For Each toolbar In _toolbars
                If toolbar IsNot Nothing Then toolbar.WithSurfaceMaterial(normalized)
            Next

            For Each groupBox In _groupBoxes
                If groupBox IsNot Nothing Then groupBox.WithSurfaceMaterial(normalized)
            Next

            For Each progressBar In _progressBars
                ' Progress bars and operation progress boxes take the key as their container's
                ' material through WithContainerSurfaceMaterial, not as their own surface.
                If progressBar IsNot Nothing Then progressBar.WithContainerSurfaceMaterial(normalized)
            Next

            For Each progressBox In _operationProgressBoxes
                If progressBox IsNot Nothing Then progressBox.WithContainerSurfaceMaterial(normalized)
            Next

            For Each card In _cards
                If card IsNot Nothing Then card.WithSurfaceMaterial(normalized)
            Next

            ' The window is refreshed once, after every registered control has the new key.
            _window.Refresh()
            Return Me
        End Function

        Public Function CreateToastOptions(message As String, Optional title As String = Nothing) As DRAVOLIOToastOptions
            ' Toasts are built at Info level and take the last applied key.
            Return DRAVOLIOToastOptions.Info(message, title).WithSurfaceMaterial(_currentMaterialKey)
        End Function

        ''' <summary>
        ''' Null lists and null items are ignored, and duplicates are detected with List.Contains
        ''' (the item type's Equals), so registering a control twice leaves one entry.
        ''' </summary>
        Private Shared Sub AddUnique(Of T As Class)(items As List(Of T), item As T)
            If items Is Nothing OrElse item Is Nothing OrElse items.Contains(item) Then Return
            items.Add(item)
        End Sub

    End Class

End Namespace
