' Stand-in for the record screen of the records system's capture program. Display shows which
' record it was asked to open in a small dialog of its own.
Namespace MUGPDACaptureUI

    Public Class clsMUGPDACaptureUI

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
        Public Top_R_ID As String
        Public Parent_R_ID As String
        Public R_ID As String
        Public PalmFields As Collection
        Public FingerprintCaptureFieldsDefined As Boolean
        Public FingerprintImageField As RENSAFENClass.clsPalmField
        Public Local As Boolean
        Public FPSearchHit As Boolean

        Public Sub Display()
            Using oForm As New Form, lblRecord As New Label, btnOK As New Button
                oForm.Text = "Record"
                oForm.ClientSize = New Size(234, 100)
                lblRecord.Name = "lblRecord"
                lblRecord.Location = New Point(5, 5)
                lblRecord.Size = New Size(224, 60)
                lblRecord.Text = "D_ID " & D_ID & ", R_ID " & R_ID & vbCrLf & "Local " & Local & ", FPSearchHit " & FPSearchHit
                btnOK.Text = "OK"
                btnOK.Location = New Point(176, 70)
                btnOK.Size = New Size(56, 24)
                btnOK.DialogResult = DialogResult.OK
                oForm.Controls.Add(lblRecord)
                oForm.Controls.Add(btnOK)
                oForm.AcceptButton = btnOK
                oForm.ShowDialog()
            End Using
        End Sub

    End Class

End Namespace
