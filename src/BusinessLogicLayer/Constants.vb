' In the root namespace: the page imports both Microsoft.VisualBasic and BusinessLogicLayer, and
' Microsoft.VisualBasic has a Constants module of its own.
Public Class Constants
    Public Enum MODULE_LIST
        Purchase = 104
    End Enum
End Class
