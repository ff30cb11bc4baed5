' Stand-in for the comm library's stored procedure parameter: its name, its position in the
' call, its value (DBNull when IsNull is set) and whether the procedure hands a value back in it.
Namespace MUGPDACommXML

    Public Class clsCommDBParam

        Public Name As String
        Public Position As Integer
        Public IsNull As Boolean
        Public Value As Object
        Public IsOutput As Boolean

        Public Sub New(ByVal sName As String, ByVal nPosition As Integer, ByVal bIsNull As Boolean, ByVal oValue As Object, Optional ByVal oDataType As Object = Nothing, Optional ByVal bIsOutput As Boolean = False)
            Name = sName
            Position = nPosition
            IsNull = bIsNull
            Value = oValue
            IsOutput = bIsOutput
        End Sub

    End Class

End Namespace
