Namespace ZenleNor.Controls

  ''' <summary>
  ''' A control that supplies its own tooltip text; the tooltip coordinator reads it.
  ''' </summary>
  Public Interface IMASTooltipProvider

    Property Tooltip As String

  End Interface

End Namespace
