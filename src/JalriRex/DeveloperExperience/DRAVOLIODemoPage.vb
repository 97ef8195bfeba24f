' DRAVOLIODemoPage pairs a non-blank title with a builder delegate, and DRAVOLIODemoPageContext is
' what that delegate receives when the page is built. The context asks its flow layout for the
' next rectangle of the requested size. It then gives the control and that rectangle to the owning
' demo through EnqueuePageControl, rather than adding the control to a host itself. Placement
' therefore happens only after the demo drains its queue.
Namespace JalriRex.DeveloperExperience

Friend NotInheritable Class DRAVOLIODemoPage
    Private ReadOnly _title As String
    Private ReadOnly _builder As Action(Of DRAVOLIODemoPageContext)

    Public Sub New(title As String, builder As Action(Of DRAVOLIODemoPageContext))
        ' A blank title is rejected because the title is used as the page's tab caption.
        If String.IsNullOrWhiteSpace(title) Then Throw New ArgumentException("Title is required.", NameOf(title))
        If builder Is Nothing Then Throw New ArgumentNullException(NameOf(builder))
        _title = title
        _builder = builder
    End Sub

    Public ReadOnly Property Title As String
        Get
            Return _title
        End Get
    End Property

    Public Sub Build(ctx As DRAVOLIODemoPageContext)
        ' Each call runs the builder again, and every control it adds is queued again.
        _builder.Invoke(ctx)
    End Sub
End Class

Friend NotInheritable Class DRAVOLIODemoPageContext
    Private ReadOnly _demo As DRAVOLIODeveloperDemo
    Private ReadOnly _layout As DRAVOLIODemoFlowLayout

    Public Sub New(demo As DRAVOLIODeveloperDemo, contentBounds As SkiaSharp.SKRect)
        If demo Is Nothing Then Throw New ArgumentNullException(NameOf(demo))
        _demo = demo
        ' Each context gets a new layout, so every page starts its flow at the top of its own
        ' content bounds.
        _layout = New DRAVOLIODemoFlowLayout(contentBounds, 10.0F)
    End Sub

    Public ReadOnly Property Layout As DRAVOLIODemoFlowLayout
        Get
            Return _layout
        End Get
    End Property

    Public Sub Add(control As JalriRex.Controls.ControlsBase, Optional width As Single = 260.0F, Optional height As Single = 38.0F)
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        ' The layout is advanced before the enqueue, and the enqueue throws if no page is being
        ' built.
        Dim bounds = _layout.NextRect(width, height)
        _demo.EnqueuePageControl(control, bounds)
    End Sub

    Public Sub AddWide(control As JalriRex.Controls.ControlsBase, Optional height As Single = 64.0F)
        Add(control, 380.0F, height)
    End Sub

    Public Function Label(text As String) As JalriRex.Controls.DRAVOLIOLabel
        Dim c As JalriRex.Controls.DRAVOLIOLabel = MASUI.Label(text)
        ' Labels always take a fixed 380 by 30 slot, the same width as AddWide.
        Add(c, 380.0F, 30.0F)
        Return c
    End Function

    Public Function Button(text As String, action As Action) As JalriRex.Controls.DRAVOLIOButton
        Dim c As JalriRex.Controls.DRAVOLIOButton = MASUI.Button(text)
        ' The handler ignores sender and arguments and just calls the action; a null action leaves
        ' the button with no click handler.
        If action IsNot Nothing Then AddHandler c.Click, Sub(sender, e) action.Invoke()
        Add(c, 260.0F, 38.0F)
        Return c
    End Function

    Public Function PrimaryButton(text As String, action As Action) As JalriRex.Controls.DRAVOLIOButton
        Dim c As JalriRex.Controls.DRAVOLIOButton = MASUI.PrimaryButton(text)
        If action IsNot Nothing Then AddHandler c.Click, Sub(sender, e) action.Invoke()
        Add(c, 260.0F, 38.0F)
        Return c
    End Function
End Class

End Namespace
