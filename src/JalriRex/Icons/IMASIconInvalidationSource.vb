' Contract for a source that raises an IconChanged event with standard EventHandler arguments.
Option Strict On
Option Explicit On
Option Infer On

Imports System

Namespace JalriRex.Icons
Public Interface IMASIconInvalidationSource
    Event IconChanged As EventHandler
End Interface
End Namespace
