''' <summary>
''' Builds Windows Forms input controls on a tab page for layout fields described by clsPalmField
''' objects, then reads and writes their values as strings. DisplayLayoutPrompt adds a label, and
''' DisplayLayoutInput adds a TextBox or a code ComboBox and hands it back through oControl.
''' GetLayoutInputValue and SetLayoutInputValue find controls in a Hashtable keyed by field tag, so
''' the caller must store each control returned by DisplayLayoutInput under its tag first. Every
''' function returns 0 on success and 1 on any failure, with the reason written to sError.
''' </summary>
Module modDisplay

    Public Function DisplayLayoutPrompt(ByRef oPalmField As RENSAFENClass.clsPalmField, ByRef oTabPage As TabPage, ByVal oLocation As Point, ByVal oSize As Size, ByRef sError As String) As Integer
        'This sub displays the field prompt.

        '24OCT2006 fieldPrep
        Const csFUNCTION As String = "modDisplay.DisplayLayoutPrompt"

        On Error GoTo ProcError

        ' The failure code is set first, so any early Exit Function or trapped error returns 1;
        ' only reaching the final assignment returns 0.
        DisplayLayoutPrompt = 1

        Dim cLabel As New Label

        cLabel.Location = oLocation
        cLabel.Size = oSize
        cLabel.Text = oPalmField.Prompt
        oTabPage.Controls.Add(cLabel)

        DisplayLayoutPrompt = 0

ProcExit:
        Exit Function

ProcError:
        ' The message has the form function name, error number, then description; the return value
        ' stays at 1.
        sError = csFUNCTION & ": " & CStr(Err.Number) & " - " & Err.Description
        GoTo ProcExit

    End Function

    Public Function DisplayLayoutInput(ByRef oPalmField As RENSAFENClass.clsPalmField, ByRef oTabPage As TabPage, ByVal oLocation As Point, ByVal oSize As Size, ByRef oControl As Control, ByRef sError As String) As Integer
        'This sub displays the seach input.

        '24OCT2006 fieldPrep
        Const csFUNCTION As String = "modDisplay.DisplayLayoutInput"

        On Error GoTo ProcError

        DisplayLayoutInput = 1

        Dim iRetVal As Integer
        Dim cTextBox As TextBox
        Dim cComboBox As ComboBox

        ' The Alphanumeric, Numeric, Date and DateTime cases build the same TextBox, capped at the
        ' field's MaxLen characters, so those types differ only in how callers treat the text.
        Select Case oPalmField.FieldTypeCode

            Case "Alphanumeric"
                cTextBox = New TextBox
                cTextBox.Location = oLocation
                cTextBox.Size = oSize
                cTextBox.MaxLength = oPalmField.MaxLen
                oControl = cTextBox
                oTabPage.Controls.Add(cTextBox)

            Case "Numeric"
                cTextBox = New TextBox
                cTextBox.Location = oLocation
                cTextBox.Size = oSize
                cTextBox.MaxLength = oPalmField.MaxLen
                oControl = cTextBox
                oTabPage.Controls.Add(cTextBox)

            '24OCT2006 fieldPrep
            Case "Date"
                cTextBox = New TextBox
                cTextBox.Location = oLocation
                cTextBox.Size = oSize
                cTextBox.MaxLength = oPalmField.MaxLen
                oControl = cTextBox
                oTabPage.Controls.Add(cTextBox)

            '24OCT2006 fieldPrep
            Case "DateTime"
                cTextBox = New TextBox
                cTextBox.Location = oLocation
                cTextBox.Size = oSize
                cTextBox.MaxLength = oPalmField.MaxLen
                oControl = cTextBox
                oTabPage.Controls.Add(cTextBox)

            Case "SingleSelectList"
                cComboBox = New ComboBox
                cComboBox.Location = oLocation
                cComboBox.Size = oSize
                ' FillCodeList reports failure with a nonzero result and its own sError message.
                iRetVal = FillCodeList(cComboBox, oPalmField.Codes, sError)
                ' On failure the function exits still returning 1, with the combo box not added to
                ' the page and oControl not assigned.
                If iRetVal Then Exit Function
                oControl = cComboBox
                oTabPage.Controls.Add(cComboBox)

            Case Else
                ' An unknown type code creates no control and returns 1 through the early exit.
                sError = "Unhandled FieldTypeCode for display of layout Field."
                Exit Function

        End Select

        DisplayLayoutInput = 0

ProcExit:
        Exit Function

ProcError:
        sError = csFUNCTION & ": " & CStr(Err.Number) & " - " & Err.Description
        GoTo ProcExit

    End Function

    Public Function FillCodeList(ByRef oComboBox As ComboBox, ByRef cCodes As Collection, ByRef sError As String) As Integer
        'This sub fills the code lists.

        '24OCT2006 fieldPrep
        Const csFUNCTION As String = "modDisplay.FillCodeList"

        On Error GoTo ProcError

        FillCodeList = 1

        Dim cCode As RENSAFENClass.clsCode
        Dim lIdx As Long

        ' Clearing first stops a second fill of the same combo box from duplicating entries.
        oComboBox.Items.Clear()

        ' A blank code is always inserted at index 0, ahead of the real codes, giving the list an
        ' empty choice whose C_ID is an empty string.
        cCode = New RENSAFENClass.clsCode
        cCode.C_ID = ""
        cCode.Code = ""
        cCode.Description = ""
        oComboBox.Items.Add(cCode)

        ' Collection items are 1-based, so this runs 1 to Count; with 3 codes the combo box ends
        ' with 4 items, and with none it holds only the blank entry.
        For lIdx = 1 To cCodes.Count
            ' Each item must be a clsCode, or CType throws and the handler returns 1.
            cCode = CType(cCodes.Item(lIdx), RENSAFENClass.clsCode)
            oComboBox.Items.Add(cCode)
        Next

        FillCodeList = 0

ProcExit:
        Exit Function

ProcError:
        sError = csFUNCTION & ": " & CStr(Err.Number) & " - " & Err.Description
        GoTo ProcExit

    End Function

    Public Function GetLayoutInputValue(ByRef cControls As Hashtable, ByVal sFieldTag As String, ByVal sFieldTypeCode As String, ByRef sValue As String, ByRef sError As String) As Integer
        'returns the current value for the corresponding layout field.

        '24OCT2006 fieldPrep
        Const csFUNCTION As String = "modDisplay.GetLayoutInputValue"

        On Error GoTo ProcError

        GetLayoutInputValue = 1

        Dim cTextBox As TextBox
        Dim cComboBox As ComboBox
        Dim cCode As RENSAFENClass.clsCode

        ' The Hashtable indexer gives Nothing for an absent key, so an unknown tag is reported by
        ' name instead of failing later in a cast.
        If cControls(sFieldTag) Is Nothing Then
            sError = "FieldTag not found in Layout: " & sFieldTag
            Exit Function
        End If

        ' The type code must match the control stored under the tag; a TextBox type on a ComboBox
        ' makes CType throw, which the handler turns into a return of 1.
        Select Case sFieldTypeCode

            Case "Alphanumeric"
                cTextBox = CType(cControls(sFieldTag), TextBox)
                sValue = cTextBox.Text

            Case "Numeric"
                cTextBox = CType(cControls(sFieldTag), TextBox)
                sValue = cTextBox.Text

            '24OCT2006 fieldPrep
            Case "Date"
                cTextBox = CType(cControls(sFieldTag), TextBox)
                sValue = cTextBox.Text

            '24OCT2006 fieldPrep
            Case "DateTime"
                cTextBox = CType(cControls(sFieldTag), TextBox)
                sValue = cTextBox.Text

            Case "SingleSelectList"
                cComboBox = CType(cControls(sFieldTag), ComboBox)
                ' SelectedItem is Nothing when nothing is selected, and that case yields an empty
                ' string, the same result as picking the blank entry.
                cCode = CType(cComboBox.SelectedItem, RENSAFENClass.clsCode)
                If cCode Is Nothing Then
                    sValue = ""
                Else
                    ' The code's C_ID is returned, not its Code or Description, so it is the value
                    ' SetLayoutInputValue expects back.
                    sValue = cCode.C_ID
                End If

            Case Else
                sError = "Unhandled FieldTypeCode for getting value of layout Field."
                Exit Function

        End Select

        GetLayoutInputValue = 0

ProcExit:
        Exit Function

ProcError:
        sError = csFUNCTION & ": " & CStr(Err.Number) & " - " & Err.Description
        GoTo ProcExit

    End Function

    Public Function SetLayoutInputValue(ByRef cControls As Hashtable, ByVal sFieldTag As String, ByVal sFieldTypeCode As String, ByRef sValue As String, ByRef sError As String) As Integer
        'This function sets the corresponding layout field to the provided value.

        '24OCT2006 fieldPrep
        Const csFUNCTION As String = "modDisplay.SetLayoutInputValue"

        On Error GoTo ProcError

        SetLayoutInputValue = 1

        Dim cComboBox As ComboBox
        Dim cTextBox As TextBox
        Dim cCode As RENSAFENClass.clsCode
        Dim lIdx As Long

        If cControls(sFieldTag) Is Nothing Then
            sError = "FieldTag not found in Layout: " & sFieldTag
            Exit Function
        End If

        Select Case sFieldTypeCode

            Case "Alphanumeric"
                cTextBox = CType(cControls(sFieldTag), TextBox)
                cTextBox.Text = sValue

            Case "Numeric"
                cTextBox = CType(cControls(sFieldTag), TextBox)
                cTextBox.Text = sValue

            '24OCT2006 fieldPrep
            Case "Date"
                cTextBox = CType(cControls(sFieldTag), TextBox)
                cTextBox.Text = sValue

            '24OCT2006 fieldPrep
            Case "DateTime"
                cTextBox = CType(cControls(sFieldTag), TextBox)
                cTextBox.Text = sValue

            Case "SingleSelectList"
                cComboBox = CType(cControls(sFieldTag), ComboBox)
                ' Clearing the selection first means a value matching no C_ID leaves the list
                ' unselected rather than keeping the previous choice.
                cComboBox.SelectedIndex = -1
                ' The search stops at the first item whose C_ID equals sValue; with items blank, A
                ' and B, the value B selects index 2.
                For lIdx = 0 To cComboBox.Items.Count - 1
                    cCode = CType(cComboBox.Items(CInt(lIdx)), RENSAFENClass.clsCode)
                    If cCode.C_ID = sValue Then
                        cComboBox.SelectedIndex = CInt(lIdx)
                        Exit For
                    End If
                Next

            Case Else
                sError = "Unhandled FieldTypeCode for setting value of layout Field."
                Exit Function

        End Select

        SetLayoutInputValue = 0

ProcExit:
        Exit Function

ProcError:
        sError = csFUNCTION & ": " & CStr(Err.Number) & " - " & Err.Description
        ' This handler exits directly instead of jumping to ProcExit, which has the same effect of
        ' returning 1 with sError set.
        Exit Function

    End Function

End Module
