' Stand-in for SkiaSharp.Skottie and SkiaSharp.SceneGraph (the only Skottie served needs SkiaSharp 4).
' It is no Lottie renderer: it reads an animation's size and duration from its JSON and draws nothing.
Imports System.Collections.Generic
Imports System.Web.Script.Serialization

Namespace SkiaSharp.SceneGraph
    Public Class InvalidationController
    End Class
End Namespace

Namespace SkiaSharp.Skottie

    <Flags>
    Public Enum AnimationRenderFlags
        SkipTopLevelIsolation = 1
        DisableTopLevelClipping = 2
    End Enum

    Public Class Animation
        Implements IDisposable

        Public ReadOnly Property Duration As TimeSpan
        Public ReadOnly Property Size As SKSize

        Private Sub New(duration As TimeSpan, size As SKSize)
            Me.Duration = duration
            Me.Size = size
        End Sub

        ''' <summary>Reads w, h, fr, ip and op of a Lottie document; Nothing when it is not one.</summary>
        Public Shared Function Parse(json As String) As Animation
            Dim root As Dictionary(Of String, Object)
            Try
                root = TryCast(New JavaScriptSerializer().DeserializeObject(json), Dictionary(Of String, Object))
            Catch ex As ArgumentException
                Return Nothing
            End Try
            If root Is Nothing OrElse Not root.ContainsKey("fr") OrElse Not root.ContainsKey("op") Then Return Nothing
            Dim fr As Double = Convert.ToDouble(root("fr"))
            Dim ip As Double = If(root.ContainsKey("ip"), Convert.ToDouble(root("ip")), 0.0)
            Dim op As Double = Convert.ToDouble(root("op"))
            Dim seconds As Double = If(fr > 0, Math.Max(0.0, op - ip) / fr, 0.0)
            Dim w As Single = If(root.ContainsKey("w"), Convert.ToSingle(root("w")), 0.0F)
            Dim h As Single = If(root.ContainsKey("h"), Convert.ToSingle(root("h")), 0.0F)
            Return New Animation(TimeSpan.FromSeconds(seconds), New SKSize(w, h))
        End Function

        Public Sub SeekFrameTime(time As TimeSpan, invalidationController As SceneGraph.InvalidationController)
        End Sub

        Public Sub Render(canvas As SKCanvas, dst As SKRect, flags As AnimationRenderFlags)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
