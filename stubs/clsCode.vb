' Stand-in for the records system's data class of one entry of a code table.
Namespace RENSAFENClass

    Public Class clsCode

        Public C_ID As String
        Public Code As String
        Public Description As String
        Public Disabled As Integer

        ' A ComboBox shows each code by its description.
        Public Overrides Function ToString() As String
            Return Description
        End Function

    End Class

End Namespace
