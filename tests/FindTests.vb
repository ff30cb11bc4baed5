''' <summary>
''' Find on the search screen, and Select and Delete on the results list it opens.
''' </summary>
<TestFixture>
Public Class FindTests

    ''' <summary>
    ''' Each test starts with database 7's five fields, one per field type the search screen
    ''' handles. The two codes 1 and 2 are the values the records below store for Sex, and the
    ''' expected rows show them as Male and Female.
    ''' </summary>
    <SetUp>
    Public Sub AddFields()
        ClearTables()
        AddField(7, 1, "Alphanumeric", "Name")
        AddField(7, 2, "SingleSelectList", "Sex", 3)
        AddField(7, 3, "Numeric", "Age")
        AddField(7, 4, "Date", "Born")
        AddField(7, 5, "DateTime", "Booked")
        AddCode(1, 3, "Male")
        AddCode(2, 3, "Female")
    End Sub

    ''' <summary>
    ''' A step that waits for the search screen, enters the values into its inputs in order (a
    ''' code by its description) and clicks Find.
    ''' </summary>
    Friend Shared Function Find(ByVal ParamArray sValues() As String) As Func(Of Boolean)
        ' The step returns False until the search screen is shown with Find enabled, so Drive
        ' tries it again on the next tick. Values go to the TextBoxes and ComboBoxes in the order
        ' the pages and their controls are enumerated, and every other control is skipped. A
        ' description that is not in the list makes FindStringExact give -1, which leaves the
        ' combo with nothing selected.
        Return Function()
                   Dim oForm As frmRetrieve = Shown(Of frmRetrieve)()
                   If oForm Is Nothing OrElse Not oForm.btnFind.Enabled Then Return False
                   Dim nValue As Integer = 0
                   For Each oPage As TabPage In oForm.tabLayout.TabPages
                       For Each oInput As Control In oPage.Controls
                           If nValue < sValues.Length And TypeOf oInput Is TextBox Then oInput.Text = sValues(nValue) : nValue += 1
                           If nValue < sValues.Length And TypeOf oInput Is ComboBox Then
                               CType(oInput, ComboBox).SelectedIndex = CType(oInput, ComboBox).FindStringExact(sValues(nValue))
                               nValue += 1
                           End If
                       Next
                   Next
                   ' Pressing through a message keeps this step from being held up by a MsgBox or
                   ' results list that the click opens modally.
                   Press(oForm.btnFind)
                   Return True
               End Function
    End Function

    ''' <summary>
    ''' The results list once it is filled, or Nothing.
    ''' </summary>
    Friend Shared Function Results() As frmSelect
        Dim oForm As frmSelect = Shown(Of frmSelect)()
        ' Until lblMatches is visible, the list is not treated as filled, and the caller's step
        ' keeps retrying.
        If oForm Is Nothing OrElse Not oForm.lblMatches.Visible Then Return Nothing
        Return oForm
    End Function

    Friend Shared Function Rows(ByVal oForm As frmSelect) As String()
        ' The first subitem is skipped because it holds the Row column, so a row reads as R_ID and
        ' then the field values. A record with only a name gives "101|Smith||||".
        Return oForm.lsvResults.Items.Cast(Of ListViewItem).Select(Function(oItem) String.Join("|", oItem.SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(oSub) oSub.Text))).ToArray()
    End Function

    ''' <summary>
    ''' The steps that close the results list and then the search screen.
    ''' </summary>
    Friend Shared ReadOnly CloseBoth() As Func(Of Boolean) = {
        Function()
            ' This assumes the results list is open. If it is not, Shown gives Nothing and the
            ' NullReferenceException becomes this step's failure in Drive.
            Press(Shown(Of frmSelect)().btnCancel)
            Return True
        End Function,
        Function()
            ' The search screen's Cancel is pressed only once the results list has gone, so the
            ' two closes are never queued on the same tick.
            If Shown(Of frmSelect)() IsNot Nothing Then Return False
            Press(Shown(Of frmRetrieve)().btnCancel)
            Return True
        End Function}

    <Test>
    Public Sub FindListsExactlyTheMatchingRecords()
        ' Only 101 and 107 should match. 102 differs in the Booked date, 103 in Sex, 104 in Name,
        ' 105 in Age and 106 in Born, and 108 belongs to database 8. 107 still matches at 23:59
        ' because the Booked criterion is a bare date, so any time that day counts.
        AddRecord(101, 7, 1, "Smith", 2, "1", 3, "40", 4, "12/25/1966", 5, "12/25/2006 10:30")
        AddRecord(102, 7, 1, "Smith", 2, "1", 3, "40", 4, "12/25/1966", 5, "12/26/2006 10:30")
        AddRecord(103, 7, 1, "Smith", 2, "2", 3, "40", 4, "12/25/1966", 5, "12/25/2006 10:30")
        AddRecord(104, 7, 1, "Jones", 2, "1", 3, "40", 4, "12/25/1966", 5, "12/25/2006 10:30")
        AddRecord(105, 7, 1, "Smith", 2, "1", 3, "41", 4, "12/25/1966", 5, "12/25/2006 10:30")
        AddRecord(106, 7, 1, "Smith", 2, "1", 3, "40", 4, "12/24/1966", 5, "12/25/2006 10:30")
        AddRecord(107, 7, 1, "Smith", 2, "1", 3, "40", 4, "12/25/1966", 5, "12/25/2006 23:59")
        AddRecord(108, 8, 1, "Smith", 2, "1", 3, "40", 4, "12/25/1966", 5, "12/25/2006 10:30")

        Drive(AddressOf NewBrateBex(7).Display,
              {Find("Smith", "Male", "40", "12/25/1966", "12/25/2006"),
               Function()
                   Dim oForm As frmSelect = Results()
                   If oForm Is Nothing Then Return False
                   Assert.AreEqual({"Row", "R_ID", "Name prompt", "Sex prompt", "Age prompt", "Born prompt", "Booked prompt"}, oForm.lsvResults.Columns.Cast(Of ColumnHeader).Select(Function(oColumn) oColumn.Text).ToArray())
                   Assert.AreEqual({"101|Smith|Male|40|12/25/1966|12/25/2006 10:30", "107|Smith|Male|40|12/25/1966|12/25/2006 23:59"}, Rows(oForm))
                   Assert.AreEqual("2 matches returned", oForm.lblMatches.Text)
                   Return True
               End Function}.Concat(CloseBoth).ToArray())
    End Sub

    <Test>
    Public Sub NonNumericEntryInANumericFieldIsRejected()
        ' This leaves Name blank and Sex unselected, and puts "forty" into Age. The expected
        ' MsgBox names the Age field. No results list opens, so only the search screen is
        ' cancelled.
        Drive(AddressOf NewBrateBex(7).Display,
              Find("", "", "forty"),
              Answer("Retrieve", "Please check the search criteria (Age)", "OK"),
              Function()
                  Press(Shown(Of frmRetrieve)().btnCancel)
                  Return True
              End Function)
    End Sub

    <Test>
    Public Sub ResultsListWithoutASearchIdSaysSo()
        Dim oForm As New frmSelect
        ' The results list is opened without a search behind it. No later step closes anything, so
        ' Display has to return after OK. Otherwise Drive's 20-second deadline still passes and
        ' fails the test.
        Drive(AddressOf oForm.Display, Answer("Select", "The Search Id is not set.", "OK"))
    End Sub

    <Test>
    Public Sub SelectOpensTheRecordAndDeleteNeedsTheRight()
        AddRecord(104, 7, 1, "Jones", 2, "1", 3, "40")

        Drive(AddressOf NewBrateBex(7).Display,
              {Find("Jones"),
               Function()
                   Dim oForm As frmSelect = Results()
                   If oForm Is Nothing Then Return False
                   Assert.AreEqual("1 match returned", oForm.lblMatches.Text)
                   ' Delete stays disabled here because, unlike DeleteRemovesTheRecordAfterYes,
                   ' this test adds no DataDelete right.
                   Assert.IsFalse(oForm.btnDelete.Enabled)
                   Press(oForm.btnSelect)
                   Return True
               End Function,
               Record("D_ID 7, R_ID 104" & vbCrLf)}.Concat(CloseBoth).ToArray())
    End Sub

    <Test>
    Public Sub DeleteRemovesTheRecordAfterYes()
        ' This row is the DataDelete right for database 7 that the test above lacks.
        Sql("INSERT INTO UserRights VALUES ('HQ', 'admin', 'DataDelete', 7)")
        AddRecord(101, 7, 1, "Smith")
        AddRecord(102, 7, 1, "Smith")
        AddRecord(103, 7, 1, "Smith")

        Drive(AddressOf NewBrateBex(7).Display,
              {Find("Smith"),
               Function()
                   Dim oForm As frmSelect = Results()
                   If oForm Is Nothing Then Return False
                   ' Only the second item, R_ID 102, is left selected, whatever the list selected
                   ' on its own.
                   oForm.lsvResults.Items(0).Selected = False
                   oForm.lsvResults.Items(1).Selected = True
                   Press(oForm.btnDelete)
                   Return True
               End Function,
               Answer("Delete", "Are you sure?", "Yes"),
               Function()
                   Dim oForm As frmSelect = Shown(Of frmSelect)()
                   ' The step waits until the list has reloaded without the deleted record.
                   If oForm.lsvResults.Items.Count <> 2 Then Return False
                   Assert.AreEqual({"101|Smith||||", "103|Smith||||"}, Rows(oForm))
                   Assert.AreEqual("2 matches returned", oForm.lblMatches.Text)
                   Return True
               End Function}.Concat(CloseBoth).ToArray())

        ' Both the record and its field values must be gone from the tables.
        Assert.AreEqual(0L, Sql("SELECT COUNT(*) FROM Records WHERE R_ID = 102"))
        Assert.AreEqual(0L, Sql("SELECT COUNT(*) FROM RecordValues WHERE R_ID = 102"))
    End Sub

    <Test>
    Public Sub CriteriaPastTwentyGoInBatchesWithTheRangesInTheirOwn()
        ClearTables()
        Dim sValues As New List(Of String)
        Dim oMatch As New List(Of Object)
        ' oMatch holds 21 field-and-value pairs, 42 entries in all. Take(40) therefore keeps
        ' fields 1 to 20, so record 202 differs only in its 21st text value.
        For nField As Integer = 1 To 21
            AddField(9, nField, "Alphanumeric", "Text" & nField)
            sValues.Add("v" & nField)
            oMatch.AddRange({nField, "v" & nField})
        Next
        AddField(9, 22, "Numeric", "Count")
        sValues.Add("5")
        AddRecord(201, 9, oMatch.Concat({22, "5"}).ToArray())
        AddRecord(202, 9, oMatch.Take(40).Concat({21, "other", 22, "5"}).ToArray())
        ' Record 203 differs only in the Numeric Count field. Listing 201 alone shows that both
        ' the 21st criterion and the numeric one were applied.
        AddRecord(203, 9, oMatch.Concat({22, "6"}).ToArray())

        Drive(AddressOf NewBrateBex(9).Display,
              {Find(sValues.ToArray()),
               Function()
                   Dim oForm As frmSelect = Results()
                   If oForm Is Nothing Then Return False
                   Assert.AreEqual({"201"}, oForm.lsvResults.Items.Cast(Of ListViewItem).Select(Function(oItem) oItem.SubItems(1).Text).ToArray())
                   Return True
               End Function}.Concat(CloseBoth).ToArray())
    End Sub

End Class
