' Holds two assembly-wide Boolean flags that stay False until other code sets them.
Option Strict Off
Option Explicit On

Imports System.Math

Friend Module glbVars

    Public bIAMAODA As Boolean
    Public bIAMAPROTO As Boolean
End Module
