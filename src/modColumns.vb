Module modColumns

    Public Function FindIndex(ByRef Columns() As String, ByRef ColumnValue As String) As Integer
        '20070329 - CR_885
        'Finds the index of "ColumnValue" found in Columns()
        ' INPUT:
        '   Columns() - Array of values.
        '   ColumnValue - Value sought in Columns().
        ' OUTPUT:
        '   Return Value - If positive number, index in Columns() of first occurence
        '                  of ColumnValue. If 0, it was not found.
        Dim vRet As Integer
        Dim vIdx As Integer

        vRet = 0
        vIdx = 0
        Do While vIdx <= UBound(Columns) And vRet = 0
            ' The 1-based position leaves 0 for not found and ends the loop, so the first match
            ' wins; an empty array returns 0.
            If Columns(vIdx) = ColumnValue Then vRet = vIdx + 1
            vIdx += 1
        Loop

        Return vRet
    End Function
End Module
