' Declares the print preview window's class, which adds no members of its own.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports BridaTor.VM

Class PrintPreviewWindow

End Class
