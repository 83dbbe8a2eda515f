' Filters a shared VAT table with a Select expression and returns either the first match's column
' value or that column's sum, formatted to two decimals, through the shared row array TMPROW.
Imports VATGenerator.CoMMonVariable

Partial Public Class Functions

    Public Function GETVAT_VALUES(ByVal CONDITION As String, ByVal Colname As String) As Object
        Try
            TMPROW = DT_vat_value.Select(CONDITION)
            If TMPROW.GetLength(0) <> 0 Then
                ' Only the first matching row is used; no match or an error returns Nothing.
                GETVAT_VALUES = Format(TMPROW(0)(Colname), "0.00")
            End If
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "Functions", "GETVAT_VALUES", False, "")
        End Try
    End Function
    Public Function GET_Sum_VAT_VALUES(ByVal CONDITION As String, ByVal Colname As String) As Double
        Dim d As Double, i As Integer
        Try
            TMPROW = DT_vat_value.Select(CONDITION)
            If TMPROW.GetLength(0) <> 0 Then
                For i = 0 To TMPROW.GetUpperBound(0)
                    ' For example, matches of 1.5 and 2.25 sum to 3.75.
                    d += TMPROW(i)(Colname)
                Next
            End If
            ' The "0.00" string converts back to Double; errors return 0.
            GET_Sum_VAT_VALUES = Format(d, "0.00")
        Catch ex As Exception
            ErrorHandler.WriteErrorLog(ex.Message, True, "Functions", "GET_Sum_VAT_VALUES", False, "")
        End Try
    End Function
End Class
