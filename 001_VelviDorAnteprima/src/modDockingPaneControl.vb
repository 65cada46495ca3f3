' Declares an enum holding two fixed numeric pane identifiers, 5003 and 5011.
Option Compare Binary
Option Explicit On
Option Strict On

Imports System.Reflection

Friend Module modDockingPaneControl

    Public Enum enmPanesID
        pid_Proprieta = 5003
        pid_Pagine = 5011
    End Enum


End Module
