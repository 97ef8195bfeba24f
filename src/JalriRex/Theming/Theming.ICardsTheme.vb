' Card theme contract exposing a single CardsVisualSet through Visuals.
Option Strict On
Option Explicit On
Option Infer On

Namespace JalriRex.Theming
Public Interface ICardsTheme
    ReadOnly Property Visuals As CardsVisualSet
End Interface
End Namespace
