' Internal contract for float content that can be attached to and detached from a float session.
Namespace ZenleNor.FloatRuntime

  Friend Interface IMASFloatContent

    Sub AttachSession(ByVal session As IMASFloatSession)

    Sub DetachSession()

  End Interface

End Namespace
