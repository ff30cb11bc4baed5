' Shows a modal list of records and lets the user open or delete one of them. The records come
' from a stored search, from a set of record IDs produced by a fingerprint search, or from record
' files kept on the device. Callers set the connection, login and field properties and then call
' Display. Load starts a one-shot timer whose tick runs DisplayInit, which disables the buttons,
' checks delete rights unless in local mode, fills the list through one of three loaders and then
' re-enables the buttons. Each helper returns 0 on success, or 1 with m_sLastError set. The hidden
' second list column holds each row's R_ID, which Select and Delete read back.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports MUGPDAClass
Imports MUGPDACommXML
Imports MUGPDADisplayForm
Imports MUGPDADisplayStatus
Imports MUGPDACaptureUI
Imports System.Windows.Forms
Imports MUGPDAImportUI

Public Class frmSelect
	Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Folder of the running assembly with a trailing backslash; RetrieveLocalDataFiles appends
    ''' "ldb" to it to find the local record files.
    ''' </summary>
    Private m_sPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\"

    Private m_sCommURL As String
    Private m_sSQLServer As String
    Private m_sDSN As String
    Private m_sDBUserName As String
    Private m_sDBPassword As String
    Private m_sSite As String
    Private m_sSI_ID As String
    Private m_sUserName As String
    Private m_sPassword As String
    Private m_sTop_D_ID As String
    Private m_sParent_D_ID As String
    Private m_sD_ID As String
    Private m_lSearchId As Long
    Private m_bLocal As Boolean

    ''' <summary>
    ''' One shared comm object serves every procedure call. Before each call it is given the
    ''' connection properties again, and Columns, Data, NumRows, ReturnValue and LastError are read
    ''' from it right after the call.
    ''' </summary>
    Private m_oMUGPDACommXML As New clsMUGPDACommXML
    ''' <summary>
    ''' Set only by CheckUserRights, and read by EnableButtons to decide whether Delete is enabled.
    ''' In local mode the check is skipped, so the flag keeps its default of False.
    ''' </summary>
    Private m_bDataDeleteRights As Boolean

    ''' <summary>
    ''' Ordered, 1-based collection of clsPalmField. The first ten entries at most become the
    ''' display columns for server results, and the whole collection is passed on to the capture UI.
    ''' It must be assigned before Display for server results; a Nothing value raises an error that
    ''' HandleErr turns into m_sLastError.
    ''' </summary>
    Private m_cPalmFields As Collection = Nothing
    Private m_bFingerprintCaptureFieldsDefined As Boolean
    Private m_oFingerprintImageField As clsPalmField = Nothing

    Private m_bFingerSearch As Boolean = False
    ''' <summary>
    ''' Record IDs to list in finger-search mode. Only the first m_iFingerSearchRIDsCount entries
    ''' are read, so the count must not exceed the array's length.
    ''' </summary>
    Private m_sFingerSearchRIDs() As String
    Private m_iFingerSearchRIDsCount As Integer

    ''' <summary>
    ''' Input panel state saved in Load. DisplayInit turns the panel off, and frmSelect_Closing puts
    ''' the saved state back.
    ''' </summary>
    Private m_bInputPanelEnabled As Boolean

    ''' <summary>
    ''' Shows and hides the "Searching" and "Displaying" status messages. Every loader path,
    ''' including each error exit, calls HideStatus.
    ''' </summary>
    Private m_oMUGPDADisplayStatus As New clsMUGPDADisplayStatus
    ''' <summary>
    ''' Text shown by Timer1_Tick when DisplayInit fails. Each failing helper writes its own message
    ''' here before returning 1.
    ''' </summary>
    Private m_sLastError As String

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Property CommURL() As String
        Get
            CommURL = m_sCommURL
        End Get
        Set(ByVal Value As String)
            m_sCommURL = Value
        End Set
    End Property

    Public Property SQLServer() As String
        Get
            SQLServer = m_sSQLServer
        End Get
        Set(ByVal Value As String)
            m_sSQLServer = Value
        End Set
    End Property

    Public Property DSN() As String
        Get
            DSN = m_sDSN
        End Get
        Set(ByVal Value As String)
            m_sDSN = Value
        End Set
    End Property

    Public Property DBUserName() As String
        Get
            DBUserName = m_sDBUserName
        End Get
        Set(ByVal Value As String)
            m_sDBUserName = Value
        End Set
    End Property

    Public Property DBPassword() As String
        Get
            DBPassword = m_sDBPassword
        End Get
        Set(ByVal Value As String)
            m_sDBPassword = Value
        End Set
    End Property

    Public Property Site() As String
        Get
            Site = m_sSite
        End Get
        Set(ByVal Value As String)
            m_sSite = Value
        End Set
    End Property

    Public Property SI_ID() As String
        Get
            SI_ID = m_sSI_ID
        End Get
        Set(ByVal Value As String)
            m_sSI_ID = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            UserName = m_sUserName
        End Get
        Set(ByVal Value As String)
            m_sUserName = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Password = m_sPassword
        End Get
        Set(ByVal Value As String)
            m_sPassword = Value
        End Set
    End Property

    Public Property Top_D_ID() As String
        Get
            Top_D_ID = m_sTop_D_ID
        End Get
        Set(ByVal Value As String)
            m_sTop_D_ID = Value
        End Set
    End Property

    Public Property Parent_D_ID() As String
        Get
            Parent_D_ID = m_sParent_D_ID
        End Get
        Set(ByVal Value As String)
            m_sParent_D_ID = Value
        End Set
    End Property

    Public Property D_ID() As String
        Get
            D_ID = m_sD_ID
        End Get
        Set(ByVal Value As String)
            m_sD_ID = Value
        End Set
    End Property

    Public Property SearchId() As Long
        Get
            SearchId = m_lSearchId
        End Get
        Set(ByVal Value As Long)
            m_lSearchId = Value
        End Set
    End Property

    Public Property PalmFields() As Collection
        Get
            PalmFields = m_cPalmFields
        End Get
        Set(ByVal Value As Collection)
            m_cPalmFields = Value
        End Set
    End Property

    Public Property FingerprintCaptureFieldsDefined() As Boolean
        Get
            FingerprintCaptureFieldsDefined = m_bFingerprintCaptureFieldsDefined
        End Get
        Set(ByVal Value As Boolean)
            m_bFingerprintCaptureFieldsDefined = Value
        End Set
    End Property

    Public Property FingerprintImageField() As clsPalmField
        Get
            FingerprintImageField = m_oFingerprintImageField
        End Get
        Set(ByVal Value As clsPalmField)
            m_oFingerprintImageField = Value
        End Set
    End Property

    Public Property FingerSearch() As Boolean
        Get
            FingerSearch = m_bFingerSearch
        End Get
        Set(ByVal Value As Boolean)
            m_bFingerSearch = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the first FingerSearchRIDsCount entries of this array are used, in groups of ten.
    ''' </summary>
    Public Property FingerSearchRIDs() As String()
        Get
            FingerSearchRIDs = m_sFingerSearchRIDs
        End Get
        Set(ByVal Value As String())
            m_sFingerSearchRIDs = Value
        End Set
    End Property

    Public Property FingerSearchRIDsCount() As Integer
        Get
            FingerSearchRIDsCount = m_iFingerSearchRIDsCount
        End Get
        Set(ByVal Value As Integer)
            m_iFingerSearchRIDsCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as Long but stored as Boolean. With Option Strict Off any nonzero value sets it
    ''' True, and the getter returns -1 for True and 0 for False.
    ''' </summary>
    Public Property Local() As Long
        Get
            Local = m_bLocal
        End Get
        Set(ByVal Value As Long)
            m_bLocal = Value
        End Set
    End Property

    ''' <summary>
    ''' Entry point for callers. It refuses to open when no search id is set, unless in local mode,
    ''' which lists device files and does not use a search id. Otherwise it shows the form modally
    ''' and returns after the form closes.
    ''' </summary>
    Public Sub Display()

        ' VB And evaluates both sides. A search id of 0 is allowed only when m_bLocal is True.
        If m_lSearchId = 0 And Not m_bLocal Then
            MsgBox("The Search Id is not set.", , Me.Text)
            Exit Sub
        End If

        Me.ShowDialog()

    End Sub

    ''' <summary>
    ''' Saves the input panel state before DisplayInit changes it. It then defers the slow loading
    ''' to a 10 ms timer, so the work runs from the dialog's message loop rather than inside Load.
    ''' </summary>
    Private Sub frmSelect_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        m_bInputPanelEnabled = InputPanel1.Enabled

        Timer1.Interval = 10
        ' Timer1 only starts the loading. Its tick handler turns it off straight away so the
        ' loading runs once.
        Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Turning the timer off before the long load stops a second tick from starting DisplayInit
        ' again.
        Timer1.Enabled = False

        ' On failure the buttons stay disabled from DisableButtons. Only Cancel is turned back on,
        ' so the user can still close the form.
        If DisplayInit() <> 0 Then
            MsgBox(m_sLastError, , Me.Text)
            btnCancel.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the setup in a fixed order: layout, disable buttons, rights check (server mode only),
    ''' list fill, enable buttons. Each step returns nonzero on failure and leaves its message in
    ''' m_sLastError, and the first failure stops the chain with a result of 1. Run-time errors in
    ''' this method itself are caught by HandleErr.
    ''' </summary>
    Private Function DisplayInit() As Integer
        On Error GoTo HandleErr
        DisplayInit = 1

        ' The panel is turned off while the list is shown. frmSelect_Closing restores the state
        ' captured in Load.
        InputPanel1.Enabled = False

        PlaceControls()

        ' Buttons are disabled before the rights check and the data load. This stops Select or
        ' Delete from acting on a partly filled list.
        If DisableButtons() <> 0 Then Exit Function
        If Not m_bLocal Then
            If CheckUserRights(m_sUserName, m_sSite) <> 0 Then Exit Function
        End If
        If DisplayResultList() <> 0 Then Exit Function
        If EnableButtons() <> 0 Then Exit Function

        DisplayInit = 0
        Exit Function

HandleErr:
        m_sLastError = "frmSelect.DisplayInit: " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Lays out the controls from the bottom up inside the working area reported by
    ''' GetWorkingDimensions. The three buttons sit in one row 8 pixels above the bottom, the label
    ''' sits 8 pixels above them, and the list fills the rest.
    ''' </summary>
    Private Sub PlaceControls()
        Dim DisplayForm As New clsMUGPDADisplayForm
        Dim Top As Long
        Dim Left As Long
        Dim Height As Long
        Dim Width As Long

        DisplayForm.GetWorkingDimensions(Me, Top, Left, Height, Width, InputPanel1)

        ' Example: Top 0, Height 268 and a 20-pixel button give button tops of 268 - 28 = 240.
        btnCancel.Top = Top + Height - (btnCancel.Height + 8)
        btnSelect.Top = btnCancel.Top
        btnDelete.Top = btnCancel.Top

        ' Example: with a button top of 240 and a 16-pixel label, the label top is 240 - 24 = 216.
        lblMatches.Top = btnCancel.Top - (lblMatches.Height + 8)

        lsvResults.Top = Top
        ' Continuing the example, the list height is 216 - 0 - 8 = 208, which leaves an 8-pixel
        ' gap above the label.
        lsvResults.Height = lblMatches.Top - lsvResults.Top - 8
        lsvResults.Left = Left
        lsvResults.Width = Width - lsvResults.Left - 8

        ' Lets the form repaint with the new layout before the load starts.
        System.Windows.Forms.Application.DoEvents()
    End Sub

    Private Function DisableButtons() As Integer
        On Error GoTo HandleErr
        DisableButtons = 1

        btnDelete.Enabled = False
        btnSelect.Enabled = False
        btnCancel.Enabled = False

        DisableButtons = 0
        Exit Function

HandleErr:
        m_sLastError = "frmSelect.DisableButtons: " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Turns the buttons back on after a successful load. Select and Cancel are always enabled
    ''' here. Delete depends on the rights flag, and in local mode the Delete button is hidden.
    ''' </summary>
    Private Function EnableButtons() As Integer
        On Error GoTo HandleErr
        EnableButtons = 1

        btnDelete.Enabled = m_bDataDeleteRights
        ' Local records are files on the device, and the server delete procedure does not apply to
        ' them, so the button is hidden instead of just disabled.
        btnDelete.Visible = Not m_bLocal
        btnSelect.Enabled = True
        btnCancel.Enabled = True

        EnableButtons = 0
        Exit Function

HandleErr:
        m_sLastError = "frmSelect.EnableButtons: " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Asks the server whether the user may delete data for this site and D_ID, through
    ''' GroupActionsCheckUserEx with four positional parameters. The UserName and Site arguments go
    ''' unread; the parameters come from the fields. A refusal does not fail setup: it only clears
    ''' m_bDataDeleteRights.
    ''' </summary>
    Private Function CheckUserRights(ByRef UserName As String, ByRef Site As String) As Integer
        Dim Params As Collection
        Dim Param As clsCommDBParam
        Dim ErrorCode As Integer

        On Error GoTo HandleErr
        CheckUserRights = 1

        Params = New Collection

        ' The second argument is the parameter's position. The procedure call passes a count of 4,
        ' matching the four parameters added here.
        Param = New clsCommDBParam("LocationCode", 1, False, m_sSite, Nothing, False)
        Params.Add(Param)

        Param = New clsCommDBParam("UserName", 2, False, m_sUserName, Nothing, False)
        Params.Add(Param)

        Param = New clsCommDBParam("SecurityActionCode", 3, False, "DataDelete", Nothing, False)
        Params.Add(Param)

        Param = New clsCommDBParam("D_ID", 4, False, m_sD_ID, Nothing, False)
        Params.Add(Param)

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            ' The two Boolean arguments differ from the data-retrieving calls in this class, which
            ' pass True, False. This call, like the delete, passes False, True, and the result is
            ' then read from ReturnValue instead of from rows.
            ErrorCode = .ExecuteProcedure("GroupActionsCheckUserEx", False, True, 4, Params)
        End With

        ' Rights are granted only when the call succeeds and the procedure's return value converts
        ' to 0. Any other return value, or a failed call, leaves Delete disabled.
        m_bDataDeleteRights = True
        ' VB Or evaluates both sides, so ReturnValue goes through CDbl even when ErrorCode is
        ' nonzero. A non-numeric value there raises an error, and HandleErr makes CheckUserRights
        ' return 1.
        If ErrorCode <> 0 Or CDbl(m_oMUGPDACommXML.ReturnValue) <> 0 Then
            m_bDataDeleteRights = False
        End If

        CheckUserRights = 0
        Exit Function

HandleErr:
        m_sLastError = "frmSelect.CheckUserRights: " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Clears the list and picks a loader. Local mode lists device files. Otherwise a finger search
    ''' lists the given record IDs, and any other search lists the rows of the stored search. Each
    ''' loader builds its own columns and calls EndUpdate itself.
    ''' </summary>
    Private Function DisplayResultList() As Integer
        Dim ErrorCode As Integer

        On Error GoTo HandleErr
        DisplayResultList = 1

        lblMatches.Visible = False

        ' Columns are cleared as well as items, because every loader adds its own "Row" and hidden
        ' "R_ID" columns first.
        lsvResults.Columns.Clear()
        lsvResults.Items.Clear()
        ' BeginUpdate holds back repainting while rows are added. The matching EndUpdate is inside
        ' each loader's success path.
        lsvResults.BeginUpdate()

        ' Lets the cleared list repaint before the loader starts.
        System.Windows.Forms.Application.DoEvents()
        If m_bLocal Then
            ErrorCode = DisplayResultListLocal()
            If ErrorCode <> 0 Then Exit Function
        Else
            If m_bFingerSearch Then
                ErrorCode = DisplayResultListFingerSearch()
                If ErrorCode <> 0 Then Exit Function

                ' if only one then auto-select it
                If lsvResults.Items.Count = 1 Then
                    ' A single finger-search hit opens straight away. This works because
                    ' DisplayResultListFingerSearch has already selected item 0, and
                    ' btnSelect_Click reads that selection. The handler ignores its sender and
                    ' event arguments.
                    btnSelect_Click(New Object, New EventArgs)
                End If
            Else
                ErrorCode = DisplayResultListNoIndexServer()
            End If
            If ErrorCode <> 0 Then Exit Function
        End If

        DisplayResultList = 0
        Exit Function

HandleErr:
        m_sLastError = "frmSelect.DisplayResultList: " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Runs SearchsRetrieve for m_lSearchId and shows one row per returned record. The display
    ''' columns are Row number, hidden R_ID and up to ten palm-field values. Values are found by
    ''' looking up each field's Tag among the result column names. If a Tag is missing, the method
    ''' stops and reports the field, keeping the rows added so far.
    ''' </summary>
    Private Function DisplayResultListNoIndexServer() As Integer
        Dim Params As Collection
        Dim Param As clsCommDBParam
        Dim ErrorCode As Integer

        On Error GoTo HandleErr
        DisplayResultListNoIndexServer = 1

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Searching")

        Params = New Collection

        ' Position 0 and a count of 1 are passed; SearchId is the only parameter of this
        ' procedure.
        Param = New clsCommDBParam("SearchId", 0, False, CStr(m_lSearchId), Nothing, False)
        Params.Add(Param)

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            ErrorCode = .ExecuteProcedure("SearchsRetrieve", True, False, 1, Params)
        End With

        If ErrorCode <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            m_sLastError = m_oMUGPDACommXML.LastError
            lblMatches.Visible = False

            Exit Function
        End If

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Displaying Result List")

        Dim sColumns() As String
        Dim sData() As String
        ' The result comes back as a column-name array and one flat data array, with the rows laid
        ' out one after another.
        sColumns = m_oMUGPDACommXML.Columns
        sData = m_oMUGPDACommXML.Data()
        Dim lNumRows As Long
        lNumRows = m_oMUGPDACommXML.NumRows
        Dim lColumnsCount As Long
        ' The row stride is UBound(sColumns), not its length. Row n's values start at n * stride
        ' in sData.
        lColumnsCount = UBound(sColumns)
        Dim lIndexR_ID As Long
        ' FindIndex's result minus 1 is used as the offset within a row. The code treats a result
        ' of 0 (giving -1) as a missing column.
        lIndexR_ID = FindIndex(sColumns, "R_ID") - 1
        Dim lDisplayFieldsCount As Long
        Dim lPalmFieldIndex As Long
        Dim lDisplayRowIndex As Long
        Dim lColumnDataIndex As Long

        ' add columns
        lsvResults.Columns.Add("Row", 36, HorizontalAlignment.Left)
        ' Width 0 hides the R_ID column. Its subitem at index 1 is what btnSelect_Click and
        ' btnDelete_Click read.
        lsvResults.Columns.Add("R_ID", 0, HorizontalAlignment.Left)

        ' At most ten palm fields are shown, taken in collection order. With three fields, three
        ' columns are added; with fifteen, only the first ten are.
        lDisplayFieldsCount = 10
        If m_cPalmFields.Count < lDisplayFieldsCount Then
            lDisplayFieldsCount = m_cPalmFields.Count
        End If

        Dim oPalmField As clsPalmField
        For lPalmFieldIndex = 1 To lDisplayFieldsCount
            oPalmField = m_cPalmFields.Item(lPalmFieldIndex)
            ' Each field column is one third of the list width, so the list usually needs
            ' horizontal scrolling when more than three fields are shown.
            lsvResults.Columns.Add(oPalmField.Prompt, lsvResults.Width \ 3, HorizontalAlignment.Left)
        Next

        ' add data
        For lDisplayRowIndex = 0 To lNumRows - 1
            Dim lDisplayRowDataIndex As Long
            Dim item As ListViewItem

            ' Example: with a stride of 5, row 2 starts at 10. A field whose FindIndex is 3 then
            ' reads sData(12).
            lDisplayRowDataIndex = lDisplayRowIndex * lColumnsCount

            item = lsvResults.Items.Add(New ListViewItem(CStr(lDisplayRowIndex + 1)))
            ' The R_ID value goes into subitem 1, the hidden column, right after the row number.
            item.SubItems.Add(sData(lDisplayRowDataIndex + lIndexR_ID))
            For lPalmFieldIndex = 1 To lDisplayFieldsCount
                oPalmField = m_cPalmFields.Item(lPalmFieldIndex)

                ' The Tag is looked up again for every row. A Tag that is not among the result
                ' columns aborts the whole list with that field named in m_sLastError.
                lColumnDataIndex = FindIndex(sColumns, oPalmField.Tag) - 1
                If lColumnDataIndex = -1 Then
                    m_oMUGPDADisplayStatus.HideStatus()
                    m_sLastError = "Could not find index in result set for Field " & oPalmField.Tag

                    lblMatches.Visible = False

                    Exit Function
                End If

                ' Single-select list fields hold a code in the data. GetDescriptionByC_ID turns it
                ' into the text shown in the list.
                If oPalmField.FieldTypeCode = "SingleSelectList" Then
                    item.SubItems.Add(oPalmField.GetDescriptionByC_ID(sData(lDisplayRowDataIndex + lColumnDataIndex)))
                Else
                    item.SubItems.Add(sData(lDisplayRowDataIndex + lColumnDataIndex))
                End If
            Next
        Next

        lsvResults.EndUpdate()

        ' With rows present, the first row is selected so that Select works without a tap. The
        ' label uses the singular wording only for exactly one row.
        If lNumRows = 0 Then
            lblMatches.Text = "No Matches"
        Else
            lsvResults.Items.Item(0).Selected = True
            If lNumRows = 1 Then
                lblMatches.Text = CStr(lNumRows) & " match returned"
            Else
                lblMatches.Text = CStr(lNumRows) & " matches returned"
            End If
        End If

        lblMatches.Visible = True

        m_oMUGPDADisplayStatus.HideStatus()

        DisplayResultListNoIndexServer = 0
        Exit Function

HandleErr:
        m_oMUGPDADisplayStatus.HideStatus()
        m_sLastError = "frmSelect.DisplayResultListNoIndexServer: " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Lists the records whose IDs are in m_sFingerSearchRIDs. It fetches them in groups of up to
    ''' ten with RecordRetrieveGroup, and row numbers continue across groups. A first
    ''' RecordRetrieveId call with RecordId "0" must succeed, but each group's call replaces the
    ''' columns and data it returned. With a count of 0 no group runs and the label reads "No
    ''' Matches".
    ''' </summary>
    Private Function DisplayResultListFingerSearch() As Integer
        Dim Params As Collection
        Dim Param As clsCommDBParam
        Dim ErrorCode As Integer

        On Error GoTo HandleErr
        DisplayResultListFingerSearch = 1

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Searching")

        Params = New Collection

        ' determine which d_id to retrieve data from
        Param = New clsCommDBParam("TopD_ID", 0, False, m_sD_ID, Nothing, False)
        Params.Add(Param)

        ' this parameter (RecordID) needs positioning so it comes after
        ' the others (so that any of the records in the family may be specified
        ' to get the results set)
        Param = New clsCommDBParam("RecordId", 1, False, "0", Nothing, False)
        ' Two parameters are sent, so the procedure call passes a count of 2.
        Params.Add(Param)

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            ' A failure here ends the load before any group is requested.
            ErrorCode = .ExecuteProcedure("RecordRetrieveId", True, False, 2, Params)
        End With

        If ErrorCode <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            m_sLastError = m_oMUGPDACommXML.LastError
            lblMatches.Visible = False

            Exit Function
        End If

        Dim sColumns() As String
        Dim sData() As String
        sColumns = m_oMUGPDACommXML.Columns
        sData = m_oMUGPDACommXML.Data()
        Dim lNumRows As Long
        lNumRows = m_oMUGPDACommXML.NumRows
        Dim lColumnsCount As Long
        lColumnsCount = UBound(sColumns)
        Dim lIndexR_ID As Long
        lIndexR_ID = FindIndex(sColumns, "R_ID") - 1
        Dim lDisplayFieldsCount As Long
        Dim lPalmFieldIndex As Long
        Dim lDisplayRowIndex As Long
        Dim lColumnDataIndex As Long

        ' add columns
        lsvResults.Columns.Add("Row", 36, HorizontalAlignment.Left)
        lsvResults.Columns.Add("R_ID", 0, HorizontalAlignment.Left)

        lDisplayFieldsCount = 10
        If m_cPalmFields.Count < lDisplayFieldsCount Then
            lDisplayFieldsCount = m_cPalmFields.Count
        End If

        Dim oPalmField As clsPalmField
        For lPalmFieldIndex = 1 To lDisplayFieldsCount
            oPalmField = m_cPalmFields.Item(lPalmFieldIndex)
            lsvResults.Columns.Add(oPalmField.Prompt, lsvResults.Width \ 3, HorizontalAlignment.Left)
        Next

        ' add data
        Dim lResultRowIndex As Integer
        Dim lParamIndex As Integer
        Dim lBatchSize As Integer
        Dim lBatchIndex As Integer
        ' Walks the ID array in steps of ten. Example: 23 IDs give groups starting at 0, 10 and
        ' 20, of sizes 10, 10 and 3.
        For lResultRowIndex = 0 To m_iFingerSearchRIDsCount - 1 Step 10

            ' how many in this batch
            lBatchSize = m_iFingerSearchRIDsCount - lResultRowIndex
            ' The last group is smaller whenever the count is not a multiple of ten. In the 23-ID
            ' example, 23 - 20 = 3.
            If lBatchSize > 10 Then
                lBatchSize = 10
            End If

            Params = New Collection

            ' determine which d_id to retrieve data from
            Param = New clsCommDBParam("TopD_ID", 0, False, m_sD_ID, Nothing, False)
            Params.Add(Param)

            ' batch size
            Param = New clsCommDBParam("NumRIDs", 1, False, CStr(lBatchSize), Nothing, False)
            Params.Add(Param)

            ' add R_IDs
            Dim sRID As String
            ' Ten ID slots are always sent, named R_ID, then R_ID2 to R_ID10, at positions 2 to
            ' 11. Slots beyond the group size are sent as empty strings, so a group of 3 sends
            ' R_ID4 to R_ID10 blank. NumRIDs tells the procedure how many of the slots are filled.
            For lParamIndex = 0 To 9
                If lParamIndex >= lBatchSize Then
                    sRID = ""
                Else
                    sRID = m_sFingerSearchRIDs(lResultRowIndex + lParamIndex)
                End If
                If lParamIndex = 0 Then
                    Param = New clsCommDBParam("R_ID", 2 + lParamIndex, False, sRID, Nothing, False)
                Else
                    Param = New clsCommDBParam("R_ID" & (lParamIndex + 1).ToString, 2 + lParamIndex, False, sRID, Nothing, False)
                End If
                Params.Add(Param)
            Next

            With m_oMUGPDACommXML
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
                ' The count of 12 is TopD_ID plus NumRIDs plus the ten ID slots.
                ErrorCode = .ExecuteProcedure("RecordRetrieveGroup", True, False, 12, Params)
            End With

            If ErrorCode <> 0 Then
                m_oMUGPDADisplayStatus.HideStatus()
                m_sLastError = m_oMUGPDACommXML.LastError
                lblMatches.Visible = False

                Exit Function
            End If

            ' get the fresh stuff
            sColumns = m_oMUGPDACommXML.Columns
            ' Each group's result is read again here, since the column layout and the stride come
            ' from that group's own result.
            sData = m_oMUGPDACommXML.Data()
            lNumRows = m_oMUGPDACommXML.NumRows
            lColumnsCount = UBound(sColumns)
            lIndexR_ID = FindIndex(sColumns, "R_ID") - 1

            ' add the returned records
            For lDisplayRowIndex = 0 To lNumRows - 1
                Dim lDisplayRowDataIndex As Long
                Dim item As ListViewItem

                ' Same flat-array arithmetic as the stored-search loader: row n starts at n *
                ' UBound(sColumns).
                lDisplayRowDataIndex = lDisplayRowIndex * lColumnsCount

                ' Row labels continue across groups. The first row of the group that starts at 10
                ' is labelled 10 + 0 + 1 = 11.
                item = lsvResults.Items.Add(New ListViewItem(CStr(lResultRowIndex + lDisplayRowIndex + 1)))
                item.SubItems.Add(sData(lDisplayRowDataIndex + lIndexR_ID))
                For lPalmFieldIndex = 1 To lDisplayFieldsCount
                    oPalmField = m_cPalmFields.Item(lPalmFieldIndex)

                    lColumnDataIndex = FindIndex(sColumns, oPalmField.Tag) - 1
                    If lColumnDataIndex = -1 Then
                        m_oMUGPDADisplayStatus.HideStatus()
                        m_sLastError = "Could not find index in result set for Field " & oPalmField.Tag

                        lblMatches.Visible = False

                        Exit Function
                    End If

                    If oPalmField.FieldTypeCode = "SingleSelectList" Then
                        item.SubItems.Add(oPalmField.GetDescriptionByC_ID(sData(lDisplayRowDataIndex + lColumnDataIndex)))
                    Else
                        item.SubItems.Add(sData(lDisplayRowDataIndex + lColumnDataIndex))
                    End If
                Next
            Next
        Next

        lsvResults.EndUpdate()

        ' Counts come from the list itself, because lNumRows only holds the last group's row
        ' count.
        If lsvResults.Items.Count = 0 Then
            lblMatches.Text = "No Matches"
        Else
            lsvResults.Items.Item(0).Selected = True
            If lsvResults.Items.Count = 1 Then
                lblMatches.Text = CStr(lsvResults.Items.Count) & " match returned"
            Else
                lblMatches.Text = CStr(lsvResults.Items.Count) & " matches returned"
            End If
        End If

        lblMatches.Visible = True

        m_oMUGPDADisplayStatus.HideStatus()

        DisplayResultListFingerSearch = 0
        Exit Function

HandleErr:
        m_oMUGPDADisplayStatus.HideStatus()
        m_sLastError = "frmSelect.DisplayResultListFingerSearch: " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Lists each .ldb file in the local folder as one row. Column headers come from the first
    ''' file's names, excluding blanks and R_ID. A later file adds a value only where its column
    ''' name at the same position matches the first file's. A file with a different layout therefore
    ''' has positions skipped, and its later values shift left under the wrong headers. Any
    ''' unreadable file stops the whole list.
    ''' </summary>
    Private Function DisplayResultListLocal() As Integer
        Dim sFileNames() As String
        Dim ErrorCode As Integer
        Dim lFileIndex As Integer
        Dim lColumnIndex As Long
        Dim sFileName As String
        Dim sColumns() As String
        Dim sData() As String
        Dim sFirstColumns() As String

        On Error GoTo HandleErr
        DisplayResultListLocal = 1

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Searching")

        ' On failure RetrieveLocalDataFiles has already set m_sLastError, so only the status and
        ' label are reset here.
        ErrorCode = RetrieveLocalDataFiles(sFileNames)
        If ErrorCode <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            lblMatches.Visible = False

            Exit Function
        End If

        ' add columns
        lsvResults.Columns.Add("Row", 36, HorizontalAlignment.Left)
        lsvResults.Columns.Add("R_ID", 0, HorizontalAlignment.Left)

        ' An empty folder gives an empty array (LBound 0, UBound -1), so the loop does not run and
        ' the label reads "No Local Records".
        For lFileIndex = LBound(sFileNames) To UBound(sFileNames)
            sFileName = sFileNames(lFileIndex)
            ErrorCode = GetDataFromLocalDataFile(sFileName, sColumns, sData)
            If ErrorCode <> 0 Then
                m_oMUGPDADisplayStatus.HideStatus()
                lblMatches.Visible = False

                Exit Function
            End If

            ' Only the first file decides which columns exist.
            If lFileIndex = LBound(sFileNames) Then
                sFirstColumns = sColumns

                For lColumnIndex = LBound(sFirstColumns) To UBound(sFirstColumns)
                    If Trim(sFirstColumns(lColumnIndex)) <> "" And Trim(sFirstColumns(lColumnIndex)) <> "R_ID" Then
                        lsvResults.Columns.Add(Trim(sFirstColumns(lColumnIndex)), lsvResults.Width \ 3, HorizontalAlignment.Left)
                    End If
                Next
            End If

            Dim item As ListViewItem
            item = lsvResults.Items.Add(New ListViewItem(CStr(lFileIndex + 1)))
            ' sData(0) is always the R_ID value, because GetDataFromLocalDataFile rejects files
            ' whose first column is not R_ID.
            item.SubItems.Add(Trim(sData(0)))
            For lColumnIndex = LBound(sColumns) To UBound(sColumns)
                If Trim(sColumns(lColumnIndex)) <> "" And Trim(sColumns(lColumnIndex)) <> "R_ID" Then
                    ' This guard stops a file with more lines than the first file from indexing
                    ' past sFirstColumns.
                    If lColumnIndex <= UBound(sFirstColumns) Then
                        If Trim(sColumns(lColumnIndex)) = Trim(sFirstColumns(lColumnIndex)) Then
                            item.SubItems.Add(Trim(sData(lColumnIndex)))
                        End If
                    End If
                End If
            Next
        Next

        lsvResults.EndUpdate()

        If lsvResults.Items.Count = 0 Then
            lblMatches.Text = "No Local Records"
        Else
            lsvResults.Items.Item(0).Selected = True
            If lsvResults.Items.Count = 1 Then
                lblMatches.Text = CStr(lsvResults.Items.Count) & " local record"
            Else
                lblMatches.Text = CStr(lsvResults.Items.Count) & " local records"
            End If
        End If

        lblMatches.Visible = True

        m_oMUGPDADisplayStatus.HideStatus()

        DisplayResultListLocal = 0
        Exit Function

HandleErr:
        m_oMUGPDADisplayStatus.HideStatus()
        m_sLastError = "frmSelect.DisplayResultListLocal: " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Finds the "ldb" folder next to the assembly and returns the full paths of its *.ldb files
    ''' through the ByRef array. A missing folder returns 1 with a message.
    ''' </summary>
    Private Function RetrieveLocalDataFiles(ByRef sFileNames() As String) As Integer
        Dim sDirectory As String
        On Error GoTo HandleErr
        sDirectory = m_sPath & "ldb"
        RetrieveLocalDataFiles = 1

        If Not System.IO.Directory.Exists(sDirectory) Then
            m_sLastError = "Local DB directory does not exist (" & sDirectory & ")."
            Exit Function
        End If

        ' GetFiles does not promise any order, so row numbers and the choice of first file follow
        ' whatever order it returns.
        sFileNames = System.IO.Directory.GetFiles(sDirectory, "*.ldb")

        RetrieveLocalDataFiles = 0
        Exit Function

HandleErr:
        m_sLastError = "frmSelect.RetrieveLocalDataFiles: " & Err.Number & " - " & Err.Description
        Exit Function
    End Function

    ''' <summary>
    ''' Reads one local record file into parallel column and value arrays, one line per column,
    ''' until a trailer line. Each line has a 128-character name field. The first line must name
    ''' R_ID, and its value starts at character 129; every other line's value starts at character
    ''' 513. Returns 1 for a missing file, a missing trailer or a first column other than R_ID.
    ''' </summary>
    Private Function GetDataFromLocalDataFile(ByVal sFileName As String, ByRef sColumns() As String, ByRef sData() As String) As Integer
        Dim ioFile As System.IO.StreamReader
        Dim sNextLine As String
        Dim bTrailerFound As Boolean
        Dim lIndex As Long

        On Error GoTo HandleErr
        GetDataFromLocalDataFile = 1

        If Not System.IO.File.Exists(sFileName) Then
            m_sLastError = "Local data file does not exist (" & sFileName & ")."
            Exit Function
        End If

        ' Every exit path closes the reader, including the error handler.
        ioFile = New System.IO.StreamReader(sFileName)

        lIndex = 0
        bTrailerFound = False
        Do While Not bTrailerFound
            sNextLine = ioFile.ReadLine
            ' Reading stops at the first line starting with "Z" or with one of the DWPEXPORT
            ' markers. A line whose first character is Z always ends the record, whatever follows
            ' it. A file that ends before any of them makes the file fail.
            If sNextLine Is Nothing Then
                m_sLastError = "No trailer in local data file (" & sFileName & ")."
                ioFile.Close()
                Exit Function
            ElseIf Mid(sNextLine, 1, Len("Z")) = "Z" Then
                ' end of DB image
                bTrailerFound = True
            ElseIf Mid(sNextLine, 1, Len("DWPEXPORTIMAGE")) = "DWPEXPORTIMAGE" Then
                ' end of image data
                bTrailerFound = True
            ElseIf Mid(sNextLine, 1, Len("DWPEXPORTPRINT")) = "DWPEXPORTPRINT" Then
                ' end of print data
                bTrailerFound = True
            ElseIf Mid(sNextLine, 1, Len("DWPEXPORTTEMPLATE")) = "DWPEXPORTTEMPLATE" Then
                ' end of template data
                bTrailerFound = True
            Else
                ' Both arrays grow by one per data line and keep their earlier contents, so
                ' afterwards they hold lIndex entries, indices 0 to lIndex - 1.
                ReDim Preserve sColumns(lIndex)
                ReDim Preserve sData(lIndex)

                ' Example: a line with "R_ID" padded to 128 characters, followed by "42", yields
                ' the column "R_ID" and, on the first line, the value "42".
                sColumns(lIndex) = Trim(Mid(sNextLine, 1, 128))
                If lIndex = 0 Then
                    If Trim(Mid(sNextLine, 1, 128)) <> "R_ID" Then
                        m_sLastError = "Expected R_ID first column - read " & Trim(Mid(sNextLine, 1, 128))
                        ioFile.Close()
                        Exit Function
                    End If
                    sData(lIndex) = Trim(Mid(sNextLine, 129))
                Else
                    ' For lines after the first, characters 129 to 512 are skipped, and only text
                    ' from character 513 on becomes the value.
                    sData(lIndex) = Trim(Mid(sNextLine, 513))
                End If

                lIndex = lIndex + 1
            End If
        Loop
        ioFile.Close()

        GetDataFromLocalDataFile = 0
        Exit Function

HandleErr:
        m_sLastError = "frmSelect.GetDataFromLocalDataFile: " & Err.Number & " - " & Err.Description
        ' The check is needed because the error may come before the reader is created.
        If Not ioFile Is Nothing Then ioFile.Close()
        Exit Function
    End Function

    ''' <summary>
    ''' Deletes the selected server record with DatabasesExpungeRecEX, after a Yes/No confirmation.
    ''' On success it removes that row and updates the match count. A failed call shows the comm
    ''' error and leaves the list as it was.
    ''' </summary>
    Private Sub btnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDelete.Click
        Dim Params As Collection
        Dim Param As clsCommDBParam
        Dim ErrorCode As Integer
        Dim sRID As String
        Dim oResponse As DialogResult

        On Error GoTo HandleErr

        ' Exactly one selected row with a non-blank hidden R_ID is required; anything else exits
        ' before the confirmation.
        If lsvResults.SelectedIndices.Count = 0 Then Exit Sub

        If lsvResults.SelectedIndices.Count > 1 Then
            MsgBox("Multiple rows selected.", , Me.Text)
            Exit Sub
        End If

        ' Subitem 1 is the zero-width R_ID column that every loader fills.
        sRID = lsvResults.Items(lsvResults.SelectedIndices(0)).SubItems(1).Text
        If sRID = "" Then
            MsgBox("Blank R_ID.", , Me.Text)
            Exit Sub
        End If

        oResponse = MsgBox("Are you sure?", MsgBoxStyle.YesNo, "Delete")
        If oResponse <> DialogResult.Yes Then Exit Sub

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Deleting")

        Params = New Collection

        Param = New clsCommDBParam("LocationCode", 1, False, m_sSite, Nothing, False)
        Params.Add(Param)

        Param = New clsCommDBParam("UserName", 2, False, m_sUserName, Nothing, False)
        Params.Add(Param)

        Param = New clsCommDBParam("D_ID", 3, False, m_sD_ID, Nothing, False)
        Params.Add(Param)

        Param = New clsCommDBParam("R_ID", 4, False, sRID, Nothing, False)
        Params.Add(Param)

        ' ExpungeCode is sent as an empty string, at position 5 of the 5 parameters.
        Param = New clsCommDBParam("ExpungeCode", 5, False, "", Nothing, False)
        Params.Add(Param)

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            ErrorCode = .ExecuteProcedure("DatabasesExpungeRecEX", False, True, 5, Params)
        End With

        If ErrorCode <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            MsgBox(m_oMUGPDACommXML.LastError, , Me.Text)
            Exit Sub
        End If

        ' The row is removed using the selection index read before the call. Row labels in the
        ' other rows are not renumbered.
        lsvResults.Items().RemoveAt(lsvResults.SelectedIndices(0))

        ' Wording follows the server search label, since Delete is hidden in local mode.
        If lsvResults.Items.Count = 0 Then
            lblMatches.Text = "No Matches"
        ElseIf lsvResults.Items.Count = 1 Then
            lblMatches.Text = CStr(lsvResults.Items.Count) & " match returned"
        Else
            lblMatches.Text = CStr(lsvResults.Items.Count) & " matches returned"
        End If

        m_oMUGPDADisplayStatus.HideStatus()

        Exit Sub

HandleErr:
        MsgBox("frmSelect.btnDelete_Click: " & Err.Number & " - " & Err.Description, , Me.Text)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Opens the capture UI for the selected record, passing on the connection, login and field
    ''' settings. The record is given as both the top and the current record, with empty parents.
    ''' DisplayResultList also calls this directly for a single finger-search hit.
    ''' </summary>
    Private Sub btnSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelect.Click
        Dim sRID As String
        Dim oMUGPDACaptureUI As clsMUGPDACaptureUI

        On Error GoTo HandleErr

        ' The same single-selection and non-blank R_ID checks as Delete.
        If lsvResults.SelectedIndices.Count = 0 Then Exit Sub

        If lsvResults.SelectedIndices.Count > 1 Then
            MsgBox("Multiple rows selected.", , Me.Text)
            Exit Sub
        End If

        sRID = lsvResults.Items(lsvResults.SelectedIndices(0)).SubItems(1).Text
        If sRID = "" Then
            MsgBox("Blank R_ID.", , Me.Text)
            Exit Sub
        End If

        oMUGPDACaptureUI = New clsMUGPDACaptureUI
        With oMUGPDACaptureUI
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            .UserName = m_sUserName
            .Password = m_sPassword
            .Site = m_sSite
            .SI_ID = m_sSI_ID
            ' The form's D_ID is used as both Top_D_ID and D_ID. The Top_D_ID property of this
            ' form is not passed on.
            .Top_D_ID = m_sD_ID
            .Parent_D_ID = ""
            .D_ID = m_sD_ID
            .Top_R_ID = sRID
            .Parent_R_ID = ""
            .R_ID = sRID
            .PalmFields = m_cPalmFields
            .FingerprintCaptureFieldsDefined = m_bFingerprintCaptureFieldsDefined
            .FingerprintImageField = m_oFingerprintImageField
            .Local = m_bLocal
            ' mark if it was a single finger search hit
            If m_bFingerSearch And lsvResults.Items.Count = 1 Then
                ' FPSearchHit is set only for a finger search that listed exactly one record. That
                ' matches the auto-select in DisplayResultList, and it is also set when the user
                ' picks that single row by hand.
                .FPSearchHit = True
            End If
            ' The capture UI is displayed from inside this handler, and this form stays open
            ' underneath.
            .Display()
        End With

        Exit Sub

HandleErr:
        MsgBox("frmSelect.btnSelect_Click: " & Err.Number & " - " & Err.Description, , Me.Text)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Closing this modal form returns control to the caller of Display.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub frmSelect_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Puts the input panel back to the state saved in Load, undoing DisplayInit's change
        ' whichever way the form closes.
        InputPanel1.Enabled = m_bInputPanelEnabled
    End Sub

End Class
