' Stand-in for the device library's status window: a small modeless window that shows what the
' program is doing until it is hidden again.
Namespace MUGPDADisplayStatus

    Public Class clsMUGPDADisplayStatus

        Private m_oForm As Form
        Private m_oLabel As Label

        Public Sub DisplayStatus(ByVal sTitle As String, ByVal sMessage As String)
            If m_oForm Is Nothing OrElse m_oForm.IsDisposed Then
                m_oForm = New Form
                m_oForm.FormBorderStyle = FormBorderStyle.FixedToolWindow
                m_oForm.StartPosition = FormStartPosition.CenterScreen
                m_oForm.ClientSize = New Size(200, 40)
                m_oLabel = New Label
                m_oLabel.Dock = DockStyle.Fill
                m_oLabel.TextAlign = ContentAlignment.MiddleCenter
                m_oForm.Controls.Add(m_oLabel)
            End If
            m_oForm.Text = sTitle
            m_oLabel.Text = sMessage
            m_oForm.Show()
            m_oForm.Refresh()
        End Sub

        Public Sub HideStatus()
            If m_oForm IsNot Nothing Then m_oForm.Hide()
        End Sub

    End Class

End Namespace
