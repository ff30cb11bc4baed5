' Stand-in for the device library's hardware query. It reports this machine's model name as the
' firmware gives it (empty when the firmware gives none); a desktop is never an MC75.
Namespace MUGPDAClass

    Public Class clsDevice

        Public Function GetHardware() As String
            Const sModelFile As String = "/sys/class/dmi/id/product_name"
            If System.IO.File.Exists(sModelFile) Then Return Trim(System.IO.File.ReadAllText(sModelFile))
            Return ""
        End Function

    End Class

End Namespace
