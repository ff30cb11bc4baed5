Imports System.IO

''' <summary>
''' The list of local .ldb records (Local=1), read from the ldb folder beside BrateBex.dll.
''' </summary>
<TestFixture>
Public Class LocalListTests

    Private ReadOnly m_sFolder As String = Path.Combine(Path.GetDirectoryName(GetType(clsBrateBex).Assembly.Location), "ldb")

    <TearDown>
    Public Sub RemoveFolder()
        If Directory.Exists(m_sFolder) Then Directory.Delete(m_sFolder, True)
    End Sub

    ''' <summary>
    ''' A record in the .ldb layout: each line a 128 wide name, the first value after it and every
    ''' later value from column 513, and a line starting with Z after the last field.
    ''' </summary>
    Private Sub WriteRecord(ByVal sR_ID As String, ByVal sLastName As String, ByVal sAge As String)
        File.WriteAllText(Path.Combine(m_sFolder, sR_ID & ".ldb"),
            "R_ID".PadRight(128) & sR_ID & vbCrLf & "LastName".PadRight(512) & sLastName & vbCrLf & "Age".PadRight(512) & sAge & vbCrLf & "Z" & vbCrLf)
    End Sub

    <Test>
    Public Sub ListsLocalRecordsAndOpensTheSelectedOne()
        Directory.CreateDirectory(m_sFolder)
        WriteRecord("501", "Brown", "52")
        WriteRecord("502", "Green", "27")
        Dim oBrateBex As New clsBrateBex
        oBrateBex.Local = 1

        Drive(AddressOf oBrateBex.Display,
              Function()
                  Dim oForm As frmSelect = Shown(Of frmSelect)()
                  If oForm Is Nothing OrElse Not oForm.lblMatches.Visible Then Return False
                  Assert.AreEqual({"Row", "R_ID", "LastName", "Age"}, oForm.lsvResults.Columns.Cast(Of ColumnHeader).Select(Function(oColumn) oColumn.Text).ToArray())
                  Assert.AreEqual("2 local records", oForm.lblMatches.Text)
                  Dim oGreen As ListViewItem = oForm.lsvResults.Items.Cast(Of ListViewItem).Single(Function(oItem) oItem.SubItems(1).Text = "502")
                  Assert.AreEqual({"Green", "27"}, {oGreen.SubItems(2).Text, oGreen.SubItems(3).Text})
                  ' Each file is closed once it is read: none is still held open.
                  For Each sFile As String In Directory.GetFiles(m_sFolder)
                      File.Open(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
                  Next
                  oForm.lsvResults.SelectedItems.Clear()
                  oGreen.Selected = True
                  Press(oForm.btnSelect)
                  Return True
              End Function,
              Record("R_ID 502" & vbCrLf & "Local True"),
              Function()
                  Press(Shown(Of frmSelect)().btnCancel)
                  Return True
              End Function)
    End Sub

    ''' <summary>
    ''' A missing folder, and a file whose R_ID line is its last, with no trailer, are each reported.
    ''' </summary>
    <TestCase("", "Local DB directory does not exist (")>
    <TestCase("R_ID", "No trailer in local data file (")>
    Public Sub UnreadableLocalStoreIsReported(ByVal sFirstField As String, ByVal sMessage As String)
        If sFirstField <> "" Then
            Directory.CreateDirectory(m_sFolder)
            File.WriteAllText(Path.Combine(m_sFolder, "503.ldb"), sFirstField.PadRight(128) & "503" & vbCrLf)
        End If
        Dim oBrateBex As New clsBrateBex
        oBrateBex.Local = 1

        Drive(AddressOf oBrateBex.Display,
              Answer("Select", sMessage, "OK"),
              Function()
                  Press(Shown(Of frmSelect)().btnCancel)
                  Return True
              End Function)
    End Sub

End Class
