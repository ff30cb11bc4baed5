Imports System.Reflection

''' <summary>
''' Drives the forms a test opens as a person would: the steps run one after another from a timer
''' while the forms are shown modally, each tried on every tick until it returns True.
''' </summary>
Friend Module Driver

    Friend Sub Drive(ByVal oStart As Action, ByVal ParamArray oSteps() As Func(Of Boolean))
        Dim nStep As Integer = 0
        Dim sFailure As String = Nothing
        Dim dDeadline As Date = Now.AddSeconds(20)

        Using oTimer As New Timer
            oTimer.Interval = 50
            AddHandler oTimer.Tick,
                Sub()
                    Try
                        If sFailure Is Nothing And nStep < oSteps.Length Then
                            If oSteps(nStep)() Then nStep += 1 : dDeadline = Now.AddSeconds(20)
                        End If
                        If Now > dDeadline And sFailure Is Nothing Then sFailure = "step " & nStep + 1 & " timed out"
                    Catch ex As Exception
                        sFailure = "step " & nStep + 1 & ": " & ex.Message
                    End Try
                    ' After a failure every form still open is closed, the top one first.
                    If sFailure IsNot Nothing And Application.OpenForms.Count > 0 Then
                        Application.OpenForms(Application.OpenForms.Count - 1).Close()
                    End If
                End Sub
            oTimer.Start()
            oStart()
            oTimer.Stop()
        End Using

        If sFailure IsNot Nothing Then Assert.Fail(sFailure)
        Assert.AreEqual(oSteps.Length, nStep, "the forms closed before every step ran")
    End Sub

    ''' <summary>
    ''' The topmost visible open form of that type, or Nothing.
    ''' </summary>
    Friend Function Shown(Of T As Form)() As T
        For nForm As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            If TypeOf Application.OpenForms(nForm) Is T AndAlso Application.OpenForms(nForm).Visible Then Return Application.OpenForms(nForm)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The visible dialog with that title (a MsgBox is titled by its caller's form), or Nothing.
    ''' </summary>
    Friend Function Dialog(ByVal sTitle As String, Optional ByVal bMessageBox As Boolean = False) As Form
        For nForm As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            Dim oForm As Form = Application.OpenForms(nForm)
            If oForm.Visible And oForm.Text = sTitle And (oForm.GetType().Name = "MessageBoxForm") = bMessageBox Then Return oForm
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A step that waits for the MsgBox with that title, checks that its text holds sText and
    ''' clicks the button sButton.
    ''' </summary>
    Friend Function Answer(ByVal sTitle As String, ByVal sText As String, ByVal sButton As String) As Func(Of Boolean)
        Return Function()
                   Dim oBox As Form = Dialog(sTitle, True)
                   If oBox Is Nothing Then Return False
                   Dim sMessage As String = oBox.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(oBox)
                   StringAssert.Contains(sText, sMessage)
                   Click(oBox, sButton)
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' A step that waits for the record screen stand-in, checks that it shows sText and closes it.
    ''' </summary>
    Friend Function Record(ByVal sText As String) As Func(Of Boolean)
        Return Function()
                   Dim oRecord As Form = Dialog("Record")
                   If oRecord Is Nothing Then Return False
                   StringAssert.Contains(sText, oRecord.Controls("lblRecord").Text)
                   Click(oRecord, "OK")
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' Clicks the button with that text among the form's controls.
    ''' </summary>
    Friend Sub Click(ByVal oForm As Form, ByVal sButton As String)
        For Each oControl As Control In oForm.Controls
            If TypeOf oControl Is Button And oControl.Text = sButton Then Press(oControl) : Exit Sub
        Next
        Assert.Fail("no button " & sButton)
    End Sub

    ''' <summary>
    ''' Clicks the button as a tap does: it takes the focus, and the click comes as a message, so
    ''' a dialog it opens does not hold up the step that pressed it.
    ''' </summary>
    Friend Sub Press(ByVal oButton As Button)
        oButton.Focus()
        oButton.BeginInvoke(New MethodInvoker(AddressOf oButton.PerformClick))
    End Sub

End Module
