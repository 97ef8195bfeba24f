' Layout node kinds numbered 0 to 7; an unset value reads as Control.
Option Strict On
Option Explicit On

Namespace ZenleNor.Layout
		Friend Enum DRAVOLIOLayoutDRAVOLIODropDownMenuNodeKind
		    Control = 0
		    Stack = 1
		    [Grid] = 2
		    SplitPane = 3
		    Flow = 4
		    TileGrid = 5
		    Section = 6
		    Page = 7
		End Enum
	End Namespace
