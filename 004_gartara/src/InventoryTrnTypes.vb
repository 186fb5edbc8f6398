' Adds inventory transaction codes to the partial Enum2 class as Shared functions returning fixed
' integers, so callers write Enum2.InventoryTrnTypes.Ship() rather than a literal.
Partial Public Class Enum2
    Public Class InventoryTrnTypes
        Public Shared Function StockTake() As Integer
            Return 1
        End Function

        Public Shared Function StockIssue() As Integer
            Return 2
        End Function

        Public Shared Function OrderCompleted() As Integer
            Return 3
        End Function

        ''' <summary>
        ''' No function returns 4; Transfer jumps from OrderCompleted's 3 to 5.
        ''' </summary>
        Public Shared Function Transfer() As Integer
            Return 5
        End Function

        Public Shared Function Ship() As Integer
            Return 6
        End Function

        Public Shared Function Returns()
            Return 7
        End Function

        Public Shared Function WarehouseSales()
            Return 8
        End Function

        Public Shared Function Distribution()
            Return 9
        End Function

        Public Shared Function RawMaterialIssue()
            Return 10
        End Function
    End Class
End Class
