Imports BridaTor.VM

Partial Public Class PageSetup

End Class
