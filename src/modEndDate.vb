Module modEndDate

    Public Function SetValue2(ByRef Value1 As String, ByRef FieldType As String) As String

        Dim sValue2 As String

        sValue2 = Value1

        ' A DateTime field's parseable Value1 becomes the end of that day, MM/dd/yyyy 23:59; any
        ' other input is returned as given.
        If FieldType = "DateTime" Then
            If IsDate(Value1) Then
                sValue2 = Format(CDate(Value1), "MM/dd/yyyy") & " 23:59"
            End If
        End If

        SetValue2 = sValue2

    End Function

    Public Function SetDTValue2(ByRef Value1 As String, ByRef Value2 As String) As String

        Dim sValue2 As String
        Dim dEndDate As Date
        Dim dStartDate As Date

        sValue2 = Value2

        'Set or Create a default End Date when only has the Start and is in
        'DateTime format.  (the only valid input at this point is a Date format field).
        If (Len(Trim(Value1)) > 0) And (IsDate(Value1)) And (Len(Trim(Value2)) = 0) Then
            sValue2 = Format(CDate(Value1), "MM/dd/yyyy") & " 23:59"
        Else
            ' When both dates carry no time of day, the end moves to 23:59 so the range covers the
            ' whole end day; otherwise Value2 is kept.
            If IsDate(Value1) And IsDate(Value2) Then
                dStartDate = CDate(Value1)
                dEndDate = CDate(Value2)
                If DatePart("h", dStartDate) = 0 And DatePart("n", dStartDate) = 0 And
                DatePart("s", dStartDate) = 0 And DatePart("h", dEndDate) = 0 And
                DatePart("n", dEndDate) = 0 And DatePart("s", dEndDate) = 0 Then
                    sValue2 = Format(CDate(Value2), "MM/dd/yyyy") & " 23:59"
                End If
            End If
        End If

        SetDTValue2 = sValue2

    End Function

End Module
