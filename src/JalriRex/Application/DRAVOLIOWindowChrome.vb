' Adds a soft shadow to any WinForms form, outside of an application window, through
' DRAVOLIOWindowChromeController. Instances come only from Attach, which builds the controller and
' immediately requests a shadow, using the SoftRounded preset when no options are given. The
' Shared Apply overload does the same but returns nothing to its caller. The instance members
' forward to the controller, which reports this class's name when it throws
' ObjectDisposedException.
Imports System.Windows.Forms
Imports JalriRex.Components

Namespace JalriRex.Application

    Public NotInheritable Class DRAVOLIOWindowChrome
        Implements IDisposable

        Private ReadOnly _controller As DRAVOLIOWindowChromeController

        ''' <summary>
        ''' Private, so every instance has already requested a shadow by the time a caller receives
        ''' it.
        ''' </summary>
        Private Sub New(owner As Form)
            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))
            _controller = New DRAVOLIOWindowChromeController(owner, "DRAVOLIOWindowChrome")
        End Sub

        Public Shared Function Attach(owner As Form, Optional options As DRAVOLIOWindowChromeOptions = Nothing) As DRAVOLIOWindowChrome
            Dim chrome As New DRAVOLIOWindowChrome(owner)
            chrome.UseSoftShadow(If(options, DRAVOLIOWindowChromeOptions.SoftRounded()))
            Return chrome
        End Function

        ''' <summary>
        ''' GC.KeepAlive holds the new chrome reachable only until this call returns. The caller
        ''' gets no reference, so this instance cannot later be cleared or disposed through this
        ''' class.
        ''' </summary>
        Public Shared Sub Apply(owner As Form, Optional options As DRAVOLIOWindowChromeOptions = Nothing)
            GC.KeepAlive(Attach(owner, options))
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
        ''' With no arguments this overload gives PopupSafe, no delay and no pulse fix, whereas
        ''' Attach without options uses SoftRounded.
        ''' </summary>
        Public Function UseSoftShadow(Optional mode As DRAVOLIOWindowShadowMode = DRAVOLIOWindowShadowMode.PopupSafe,
                                      Optional applyDelayMs As Integer = 0,
                                      Optional usePulseFix As Boolean = False) As DRAVOLIOWindowChrome
            Dim options As New DRAVOLIOWindowChromeOptions() With {
                .ShadowMode = mode,
                .ApplyDelayMs = applyDelayMs,
                .UsePulseFix = usePulseFix
            }
            Return UseSoftShadow(options)
        End Function

        Public Function UseSoftShadow(options As DRAVOLIOWindowChromeOptions) As DRAVOLIOWindowChrome
            _controller.UseSoftShadow(options)
            Return Me
        End Function

        ''' <summary>
        ''' This instance Apply is distinct from the Shared Apply(owner, options) above. It
        ''' re-applies an existing shadow and does nothing if none exists.
        ''' </summary>
        Public Sub Apply()
            _controller.Apply()
        End Sub

        Public Sub Clear()
            _controller.Clear()
        End Sub

        ''' <summary>
        ''' Exposes the controller's mapping to other code in the same assembly.
        ''' </summary>
        Friend Shared Function ToInternalShadowMode(mode As DRAVOLIOWindowShadowMode) As DwmShadow.ShadowMode
            Return DRAVOLIOWindowChromeController.ToInternalShadowMode(mode)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _controller.Dispose()
        End Sub

    End Class

End Namespace
