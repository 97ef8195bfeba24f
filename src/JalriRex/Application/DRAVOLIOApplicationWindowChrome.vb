' Exposes the window chrome of an application window as a thin facade over
' DRAVOLIOWindowChromeController. Each member forwards to that controller, which is given this
' class's name so that its ObjectDisposedException identifies this facade. The UseSoftShadow calls
' return the same instance so they can be chained with Apply or Clear.
Imports System.Windows.Forms

Namespace JalriRex.Application

    Public NotInheritable Class DRAVOLIOApplicationWindowChrome
        Implements IDisposable

        Private ReadOnly _controller As DRAVOLIOWindowChromeController

        Friend Sub New(owner As Form)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _controller = New DRAVOLIOWindowChromeController(owner, "DRAVOLIOApplicationWindowChrome")
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _controller.IsDisposed
            End Get
        End Property

        Public ReadOnly Property HasShadow As Boolean
            Get
                Return _controller.HasShadow
            End Get
        End Property

        ''' <summary>
        ''' Packs the optional arguments into options and forwards them. Calling it with no
        ''' arguments gives PopupSafe, no delay and no pulse fix, which is not the SoftRounded
        ''' preset used when Nothing is passed as options.
        ''' </summary>
        Public Function UseSoftShadow(Optional mode As DRAVOLIOWindowShadowMode = DRAVOLIOWindowShadowMode.PopupSafe,
                                      Optional applyDelayMs As Integer = 0,
                                      Optional usePulseFix As Boolean = False) As DRAVOLIOApplicationWindowChrome
            Dim options As New DRAVOLIOWindowChromeOptions() With {
                .ShadowMode = mode,
                .ApplyDelayMs = applyDelayMs,
                .UsePulseFix = usePulseFix
            }
            Return UseSoftShadow(options)
        End Function

        Public Function UseSoftShadow(options As DRAVOLIOWindowChromeOptions) As DRAVOLIOApplicationWindowChrome
            _controller.UseSoftShadow(options)
            Return Me
        End Function

        ''' <summary>
        ''' Apply does nothing until a shadow has been requested; Clear removes the shadow but
        ''' leaves the facade usable.
        ''' </summary>
        Public Sub Apply()
            _controller.Apply()
        End Sub

        Public Sub Clear()
            _controller.Clear()
        End Sub

        ''' <summary>
        ''' Repeated calls are ignored by the controller. After this call, UseSoftShadow throws
        ''' ObjectDisposedException.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _controller.Dispose()
        End Sub

    End Class

End Namespace
