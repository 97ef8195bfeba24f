Namespace ZenleNor.FloatRuntime

  ''' <summary>
  ''' Input policy of float content: which input it takes and how outside pointers and Escape
  ''' close it. The input router reads it from the request's content.
  ''' </summary>
  Friend Interface IMASFloatInputPolicy

    ReadOnly Property AcceptsPointerInput As Boolean

    ReadOnly Property AcceptsKeyboardInput As Boolean

    ReadOnly Property AcceptsTextInput As Boolean

    ReadOnly Property CloseOnOutsidePointer As Boolean

    ReadOnly Property SwallowOutsidePointer As Boolean

    ReadOnly Property CloseOnEscape As Boolean

  End Interface

End Namespace
