''' <summary>
''' The search screen that clsBrateBex.Display opens: fields, Reset and Cancel.
''' </summary>
<TestFixture>
Public Class SearchScreenTests

    <SetUp>
    Public Sub ClearServer()
        ' ClearTables runs before each test, so rows left by earlier tests cannot change what the
        ' screen lists or the COUNT(*) results on Searchs.
        ClearTables()
    End Sub

    <Test>
    Public Sub ShowsEnabledFieldsWithCodesOverTwoPages()
        ' Nine fields of database 7 get F_ID 1 to 9, and so DisplayOrder 1 to 9. Sex gets code
        ' table 3, and Hidden is the only field with Disabled set to 1.
        Dim sTags() As String = {"Name", "Age", "Born", "Booked", "Sex", "Hidden", "City", "Street", "Zip"}
        Dim sTypes() As String = {"Alphanumeric", "Numeric", "Date", "DateTime", "SingleSelectList", "Alphanumeric", "Alphanumeric", "Alphanumeric", "Numeric"}
        For nField As Integer = 0 To 8
            AddField(7, nField + 1, sTypes(nField), sTags(nField), If(sTags(nField) = "Sex", 3, Nothing), If(sTags(nField) = "Hidden", 1, 0))
        Next
        AddCode(1, 3, "Male")
        AddCode(2, 3, "Female")
        ' Code 3 is disabled, so only Male and Female are expected. The expected list puts a blank
        ' entry first and Female before Male, even though Male was added first.
        AddCode(3, 3, "Other", 1)

        Drive(AddressOf NewBrateBex(7).Display,
              Function()
                  Dim oForm As frmRetrieve = Shown(Of frmRetrieve)()
                  ' Returning False here leaves this step unfinished until the form exists and
                  ' btnFind is enabled, so the checks below see a fully built screen.
                  If oForm Is Nothing OrElse Not oForm.btnFind.Enabled Then Return False
                  Dim sPrompts As New List(Of String)
                  Dim sCodes As New List(Of String)
                  For Each oPage As TabPage In oForm.tabLayout.TabPages
                      For Each oControl As Control In oPage.Controls
                          If TypeOf oControl Is Label Then sPrompts.Add(oControl.Text)
                          If TypeOf oControl Is ComboBox Then
                              For Each oCode As Object In CType(oControl, ComboBox).Items
                                  sCodes.Add(oCode.ToString())
                              Next
                          End If
                      Next
                  Next
                  ' Eight fields remain once Hidden is left out, and they are expected to fill
                  ' exactly two tab pages.
                  Assert.AreEqual(2, oForm.tabLayout.TabPages.Count)
                  Assert.IsFalse(oForm.mnuFingerSearch.Enabled)
                  ' Each label text is the field's Prompt, which AddField builds as the tag plus "
                  ' prompt". Hidden prompt is absent because that field is disabled.
                  Assert.AreEqual({"Name prompt", "Age prompt", "Born prompt", "Booked prompt", "Sex prompt", "City prompt", "Street prompt", "Zip prompt"}, sPrompts)
                  Assert.AreEqual({"", "Female", "Male"}, sCodes)
                  Assert.IsTrue(oForm.tabLayout.TabPages(0).Controls.OfType(Of TextBox).Any())
                  Press(oForm.btnCancel)
                  Return True
              End Function)
    End Sub

    <Test>
    Public Sub DatabaseWithoutFieldsSaysSo()
        ' Nothing is added for database 8, so it has no PalmFields rows. The message box comes
        ' first, and btnFind then stays disabled.
        Drive(AddressOf NewBrateBex(8).Display,
              Answer("Retrieve", "There are no Palm Fields defined for this Database.", "OK"),
              Function()
                  Dim oForm As frmRetrieve = Shown(Of frmRetrieve)()
                  Assert.IsFalse(oForm.btnFind.Enabled)
                  Press(oForm.btnCancel)
                  Return True
              End Function)
    End Sub

    <Test>
    Public Sub ResetKeepsTheSearchAndCancelDeletesIt()
        ' Declared outside the lambdas, so the id read in the first step is still available after
        ' Drive returns.
        Dim nSearchId As Long
        AddField(7, 1, "Alphanumeric", "Name")

        Drive(AddressOf NewBrateBex(7).Display,
              Function()
                  Dim oForm As frmRetrieve = Shown(Of frmRetrieve)()
                  If oForm Is Nothing OrElse Not oForm.btnReset.Enabled Then Return False
                  nSearchId = oForm.SearchId
                  oForm.tabLayout.TabPages(0).Controls.OfType(Of TextBox).Single().Text = "Smith"
                  Press(oForm.btnReset)
                  Return True
              End Function,
              Function()
                  Dim oForm As frmRetrieve = Shown(Of frmRetrieve)()
                  If Not oForm.btnReset.Enabled Then Return False
                  ' After Reset, the text box is empty again while the form keeps the same
                  ' SearchId, and Searchs still holds exactly one row.
                  Assert.AreEqual("", oForm.tabLayout.TabPages(0).Controls.OfType(Of TextBox).Single().Text)
                  Assert.AreEqual(nSearchId, oForm.SearchId)
                  Assert.AreEqual(1L, Sql("SELECT COUNT(*) FROM Searchs"))
                  Press(oForm.btnCancel)
                  Return True
              End Function)

        ' Checking for a positive id first stops the final count from passing only because no id
        ' was ever captured.
        Assert.Greater(nSearchId, 0L)
        Assert.AreEqual(0L, Sql("SELECT COUNT(*) FROM Searchs WHERE SearchId = @p0", nSearchId))
    End Sub

End Class
