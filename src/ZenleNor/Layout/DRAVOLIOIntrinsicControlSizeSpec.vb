Imports SkiaSharp

Namespace ZenleNor.Layout
''' <summary>
''' Preferred, minimum and maximum intrinsic size of a control in DIP, as its size policy declares
''' them for DRAVOLIOSizeResolver.FromMeasured.
''' </summary>
Friend NotInheritable Class DRAVOLIOIntrinsicControlSizeSpec

    Friend ReadOnly Property Preferred As SKSize
    Friend ReadOnly Property Minimum As SKSize
    Friend ReadOnly Property Maximum As SKSize

    Friend Sub New(preferred As SKSize, minimum As SKSize, maximum As SKSize)
        Me.Preferred = preferred
        Me.Minimum = minimum
        Me.Maximum = maximum
    End Sub

End Class
End Namespace
