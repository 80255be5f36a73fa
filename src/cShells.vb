Namespace EposDatabase

' Shells for types of the point-of-sale program that cUDPSender only names.
Public Class cTransItem
End Class

Public Class cPluStockRec
    Public Enum eNumCountDownType
        eNone = 0
    End Enum
End Class

Public Class cPluStockQtyBalance
    Public Class cEngine
        Public Class cBalanceRec
            Public Enum eNotifyApiState
                eNone = 0
            End Enum
        End Class
    End Class
End Class
End Namespace
