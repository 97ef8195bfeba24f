Imports SkiaSharp

Namespace ZenleNor.Components.DropDownMenu

  ''' <summary>
  ''' Shared contract for controls that can trigger a <see cref="DRAVOLIODropDownMenu"/>.
  ''' Frame controls implement this fully.
  ''' Lightweight views expose <see cref="MenuBuilder"/> and <see cref="CommandHandler"/>
  ''' so the host forms can wire menus in one place.
  ''' </summary>
  Friend Interface IMASMenuTrigger


    ''' <summary>Menu content builder. Assigned by the host form for lightweight views.
    ''' Frame controls may provide their own static builder and ignore this property.</summary>
    Property MenuBuilder As Action(Of DRAVOLIODropDownMenuBuilder)

    ''' <summary>Menu command handler. Assigned by the host form for lightweight views.</summary>
    Property CommandHandler As Action(Of String)

    ''' <summary>Opens the menu anchored below / beside this control.</summary>
    Sub ShowMenu()

    ''' <summary>Closes the menu if it is currently open.</summary>
    Sub CloseMenu()

    ''' <summary>Returns the anchor rect for this trigger in physical pixels.</summary>
    Function GetMenuAnchorRectPx() As SKRect

  End Interface

End Namespace
