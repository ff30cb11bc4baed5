' Stand-in for the records system's data class of a database field as the handheld shows it,
' with the codes of a SingleSelectList field.
Namespace RENSAFENClass

    Public Class clsPalmField

        Public PF_ID As String
        Public F_ID As String
        Public D_ID As String
        Public FieldTypeCode As String
        Public Prompt As String
        Public Disabled As Integer
        Public DisplayOrder As Integer
        Public Tag As String
        Public CT_ID As String
        Public MaxLen As Integer
        Public Codes As New Collection

        ''' <summary>
        ''' The description of the code with that C_ID among Codes, or "" when none has it.
        ''' </summary>
        Public Function GetDescriptionByC_ID(ByVal sC_ID As String) As String
            For Each oCode As clsCode In Codes
                If oCode.C_ID = sC_ID Then Return oCode.Description
            Next
            Return ""
        End Function

    End Class

End Namespace
