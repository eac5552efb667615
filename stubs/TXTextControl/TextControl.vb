' Stand-in for TX Text Control's TextControl (the word-processing control): a plain control that
' the main window keeps hidden.
Namespace TXTextControl
    Public Class TextControl
        Inherits Control
    End Class
End Namespace
