' Internal contract for objects that can be attached to and detached from a float session.
Namespace ZenleNor.FloatRuntime

  Friend Interface IMASFloatSessionAware

    Sub AttachFloatSession(ByVal session As IMASFloatSession)

    Sub DetachFloatSession()

  End Interface

End Namespace
