' Declares an empty class with no base type or members.
Imports System.Windows.Forms

Public Class CeContextMenuStrip

End Class
