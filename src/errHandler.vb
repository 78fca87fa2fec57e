' Declares errHandler, an assembly-only class with no members.
Option Strict On
Option Explicit On

Friend Class errHandler

End Class
