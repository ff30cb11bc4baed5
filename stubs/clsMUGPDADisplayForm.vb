' Stand-in for the device library that measures a form's working area. On a desktop the soft
' keyboard (InputPanel) takes no room, so the working area is the form's whole client area.
Namespace MUGPDADisplayForm

    Public Class clsMUGPDADisplayForm

        Public Sub GetWorkingDimensions(ByVal oForm As Form, ByRef nTop As Long, ByRef nLeft As Long, ByRef nHeight As Long, ByRef nWidth As Long, ByVal oInputPanel As Microsoft.WindowsCE.Forms.InputPanel)
            nTop = 0
            nLeft = 0
            nHeight = oForm.ClientSize.Height
            nWidth = oForm.ClientSize.Width
        End Sub

    End Class

End Namespace
