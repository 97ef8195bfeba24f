' A callback that maps one verification scenario to a captured SkiaSharp bitmap.
Namespace ZenleNor.Verification
    Friend Delegate Function DRAVOLIORenderCaptureHandler(scenario As DRAVOLIORenderVerificationScenario) As SkiaSharp.SKBitmap
End Namespace
