Imports System.IO

''' <summary>
''' Finger > Search on the search screen: the capture, the server's matches and the list of them.
''' </summary>
<TestFixture>
Public Class FingerSearchTests

    ''' <summary>
    ''' Each test writes the capture file here, and RemoveImage deletes it afterwards. File.Delete
    ''' does not throw when the file is missing.
    ''' </summary>
    Private ReadOnly m_sImage As String = Path.Combine(Path.GetTempPath(), "bratebex-capture.fpf")

    <SetUp>
    Public Sub AddPrints()
        ClearTables()
        AddField(7, 1, "Alphanumeric", "Name")
        Sql("INSERT INTO FingerFields VALUES (7, 7, 9, 'Print', 'Print')")
        AddRecord(301, 7, 1, "Smith")
        AddRecord(302, 7, 1, "Jones")
        AddRecord(303, 7, 1, "Brown")
        ' Finger 1 holds "A" for 301 and 302 and "B" for 303, while finger 2 holds "A" only for
        ' 301. So "A" as finger 1 matches two records, "A" as finger 2 matches one, and "C"
        ' matches none.
        AddPrint(301, "1", "A")
        AddPrint(302, "1", "A")
        AddPrint(303, "1", "B")
        AddPrint(301, "2", "A")
    End Sub

    <TearDown>
    Public Sub RemoveImage()
        File.Delete(m_sImage)
    End Sub

    Private Sub AddPrint(ByVal nR_ID As Integer, ByVal sFinger As String, ByVal sImage As String)
        ' The print is stored as the ASCII bytes of its letter. File.WriteAllText writes UTF-8
        ' without a byte order mark, which gives the same bytes for such letters, so the captured
        ' file equals the stored print.
        Sql("INSERT INTO Prints VALUES (@p0, @p1, @p2)", nR_ID, sFinger, Text.Encoding.ASCII.GetBytes(sImage))
    End Sub

    ''' <summary>
    ''' Opens the search screen, captures an image file holding sImage as that finger, then runs
    ''' the steps given.
    ''' </summary>
    Private Sub SearchFinger(ByVal sImage As String, ByVal sFinger As String, ByVal ParamArray oSteps() As Func(Of Boolean))
        File.WriteAllText(m_sImage, sImage)
        Drive(AddressOf NewBrateBex(7).Display,
              New Func(Of Boolean)() {Function()
                   Dim oForm As frmRetrieve = Shown(Of frmRetrieve)()
                   If oForm Is Nothing OrElse Not oForm.mnuFingerSearch.Enabled Then Return False
                   ' The menu click is queued as a message, so the capture dialog it opens modally
                   ' does not hold up this step.
                   oForm.BeginInvoke(New MethodInvoker(AddressOf oForm.mnuFingerSearch.PerformClick))
                   Return True
               End Function,
               Function()
                   Dim oCapture As Form = Dialog("Capture")
                   If oCapture Is Nothing Then Return False
                   ' Single throws unless the capture dialog has exactly one TextBox and one
                   ' ComboBox.
                   oCapture.Controls.OfType(Of TextBox).Single().Text = m_sImage
                   oCapture.Controls.OfType(Of ComboBox).Single().Text = sFinger
                   Click(oCapture, "OK")
                   Return True
               End Function}.Concat(oSteps).Concat(FindTests.CloseBoth).ToArray())
    End Sub

    Private Shared Function Listed(ByVal sMatches As String, ByVal ParamArray sR_IDs() As String) As Func(Of Boolean)
        Return Function()
                   Dim oForm As frmSelect = FindTests.Results()
                   If oForm Is Nothing Then Return False
                   Assert.AreEqual(sMatches, oForm.lblMatches.Text)
                   ' The R_IDs come from the second subitem, after the Row column.
                   Assert.AreEqual(sR_IDs, oForm.lsvResults.Items.Cast(Of ListViewItem).Select(Function(oItem) oItem.SubItems(1).Text).ToArray())
                   Return True
               End Function
    End Function

    <Test>
    Public Sub CaptureMatchingTwoRecordsListsBoth()
        SearchFinger("A", "1", Listed("2 matches returned", "301", "302"))
    End Sub

    <Test>
    Public Sub CaptureMatchingOneRecordOpensItAtOnce()
        ' Only 301 has "A" as finger 2. The test expects the record screen to open directly, with
        ' FPSearchHit True.
        SearchFinger("A", "2", Record("D_ID 7, R_ID 301" & vbCrLf & "Local False, FPSearchHit True"))
    End Sub

    <Test>
    Public Sub CaptureMatchingNoRecordSaysSo()
        ' lblMatches becomes visible even when nothing matches, so Listed still finds the list and
        ' checks that it is empty.
        SearchFinger("C", "1", Listed("No Matches"))
    End Sub

    <Test>
    Public Sub MatchesPastTenAreReadInBatches()
        ' Ten more finger 1 "A" prints bring the matches to 12.
        For nR_ID As Integer = 311 To 320
            AddRecord(nR_ID, 7, 1, "Smith")
            AddPrint(nR_ID, "1", "A")
        Next
        SearchFinger("A", "1",
                     Listed("12 matches returned", "301", "302", "311", "312", "313", "314", "315", "316", "317", "318", "319", "320"),
                     Function()
                         ' The twelfth item's Row column must read 12.
                         Assert.AreEqual("12", FindTests.Results().lsvResults.Items(11).Text)
                         Return True
                     End Function)
    End Sub

End Class
