' Stand-in for the fingerprint capture device. Display asks the person for an image file and the
' finger it shows, in place of a scan; ImageByteArray is that file's bytes.
Namespace MUGPDAImportUI

    Public Class clsImportUI

        Public Enum MUGPDAImportType
            ImportTypeFPFRetrieveUsers
        End Enum

        Public CommURL As String
        Public SQLServer As String
        Public DSN As String
        Public DBUserName As String
        Public DBPassword As String
        Public UserName As String
        Public Password As String
        Public Site As String
        Public SI_ID As String
        Public Top_D_ID As String
        Public Parent_D_ID As String
        Public D_ID As String
        Public F_ID As String
        Public ReturnImageByteArrayToCaller As Boolean
        Public DisplayType As MUGPDAImportType
        Public Finger As String

        Private m_oImage() As Byte
        Private m_nImageType As MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType

        Public Property ImageType() As MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType
            Get
                Return m_nImageType
            End Get
            Set(ByVal Value As MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType)
                m_nImageType = Value
            End Set
        End Property

        ''' <summary>
        ''' Shows the capture dialog; False when the person cancels.
        ''' </summary>
        Public Function Display() As Boolean
            Using oForm As New Form, txtFile As New TextBox, cboFinger As New ComboBox
                Dim btnOK As New Button, btnCancel As New Button
                oForm.Text = "Capture"
                oForm.ClientSize = New Size(234, 110)
                oForm.Controls.Add(New Label With {.Text = "Image file", .Location = New Point(5, 8), .Size = New Size(70, 20)})
                txtFile.Location = New Point(80, 5)
                txtFile.Size = New Size(150, 20)
                oForm.Controls.Add(New Label With {.Text = "Finger", .Location = New Point(5, 38), .Size = New Size(70, 20)})
                cboFinger.Location = New Point(80, 35)
                cboFinger.Size = New Size(60, 20)
                For nFinger As Integer = 1 To 10
                    cboFinger.Items.Add(CStr(nFinger))
                Next
                btnOK.Text = "OK"
                btnOK.Location = New Point(112, 75)
                btnOK.Size = New Size(56, 24)
                btnOK.DialogResult = DialogResult.OK
                btnCancel.Text = "Cancel"
                btnCancel.Location = New Point(176, 75)
                btnCancel.Size = btnOK.Size
                btnCancel.DialogResult = DialogResult.Cancel
                oForm.Controls.AddRange(New Control() {txtFile, cboFinger, btnOK, btnCancel})
                oForm.AcceptButton = btnOK
                oForm.CancelButton = btnCancel

                If oForm.ShowDialog() <> DialogResult.OK Then Return False
                m_oImage = System.IO.File.ReadAllBytes(txtFile.Text)
                Finger = cboFinger.Text
                Return True
            End Using
        End Function

        Public Function ImageByteArray() As Byte()
            Return m_oImage
        End Function

        Public Function GetImageTypeFileExtension() As String
            Return ImageType.ToString().Substring(Len("ImageType")).ToLower()
        End Function

    End Class

End Namespace
