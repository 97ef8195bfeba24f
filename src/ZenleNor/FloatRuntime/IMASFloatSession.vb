' Internal session contract for float content. It offers result and close calls (Accept, Complete,
' Cancel, Fail, Close), setting and releasing a shield, reading and changing pixel bounds, and
' requesting an invalidate.
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime

  Friend Interface IMASFloatSession

    ReadOnly Property Handle As DRAVOLIOFloatHandle

    Sub Accept(ByVal result As Object)

    Sub Complete(ByVal result As DRAVOLIOFloatResult,
                 ByVal closeReason As DRAVOLIOFloatCloseReason)

    Sub Cancel()

    Sub Fail(ByVal errorMessage As String)

    Sub Close(ByVal reason As DRAVOLIOFloatCloseReason)

    Sub ReleaseShield()

    Sub SetShield(ByVal options As DRAVOLIOFloatShieldOptions)

    ReadOnly Property AvailableBoundsPx As SKRect

    ''' <summary>
    ''' Returns its bounds through the ByRef boundsPx argument and reports success as a Boolean.
    ''' </summary>
    Function TryGetBoundsPx(ByRef boundsPx As SKRect) As Boolean

    Function TrySetBoundsPx(ByVal boundsPx As SKRect) As Boolean

    Sub RequestInvalidate()

  End Interface

End Namespace
