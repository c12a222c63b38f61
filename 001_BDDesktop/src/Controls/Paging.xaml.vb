' A UserControl with no code-behind logic of its own.
Imports System.Windows.Controls

Namespace Controls
Public Class Paging
    Inherits UserControl
End Class
End Namespace
