' Drives a search-entry screen for a handheld device. It loads a database's field definitions from
' a remote procedure service, builds one prompt and one input control per enabled field across
' numbered tab pages, and stores the typed values as criteria under a server-created search id.
' Setup is deferred from Load to a timer tick, and Reset reruns the same sequence while keeping
' the existing search id. Find saves the criteria and opens frmSelect with the shared connection
' and search state; the fingerprint menu captures one finger and passes the matching record ids to
' frmSelect instead. Most private functions return 0 on success and 1 on failure, leaving the
' message in m_sLastError.
Option Strict Off
Option Explicit On

Imports MUGPDAClass
Imports MUGPDACommXML
Imports MUGPDAImportUI
Imports MUGPDAIFImportUI
Imports MUGPDADisplayStatus
Imports MUGPDADisplayForm

''' <summary>
''' Modal form opened through Display. Callers set the connection, user and database id properties
''' before showing it, because the setup scheduled by Load reads them.
''' </summary>
Public Class frmRetrieve

    ''' <summary>
    ''' Designer constructor only; no connection or id state is set here, so the properties must be
    ''' assigned before Display.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region "Private Variables"
    ''' <summary>
    ''' Folder of the running assembly's CodeBase with a trailing backslash, computed once when the
    ''' form is constructed.
    ''' </summary>
    Private m_sPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.GetName.CodeBase) & "\"
    ''' <summary>
    ''' Connection settings. Before every remote call they are copied into m_oMUGPDACommXML, and
    ''' they are also handed on to frmSelect and the import UI.
    ''' </summary>
    Private m_sCommURL As String
    Private m_sSQLServer As String
    Private m_sDSN As String
    Private m_sDBUserName As String
    Private m_sDBPassword As String

    Private m_sSite As String
    Private m_sSI_ID As String
    Private m_sUserName As String
    Private m_sPassword As String
    ''' <summary>
    ''' Top_D_ID is sent when a search is created and when a fingerprint search runs; D_ID selects
    ''' which field definitions and criteria rows apply.
    ''' </summary>
    Private m_sTop_D_ID As String
    ''' <summary>
    ''' An empty Parent_D_ID is required for Find and for finger search to open frmSelect, and for
    ''' Cancel to delete the search.
    ''' </summary>
    Private m_sParent_D_ID As String
    Private m_sD_ID As String
    ''' <summary>
    ''' Server-assigned search id. 0 means none exists yet, which makes CreateNewSearch request one
    ''' and makes DeleteExistingSearch do nothing.
    ''' </summary>
    Private m_lSearchId As Long = 0
    ''' <summary>
    ''' When set, DisplayInit skips all remote work, and the timer opens frmSelect directly and then
    ''' closes this form.
    ''' </summary>
    Private m_bLocal As Boolean

    ''' <summary>
    ''' Single comm object shared by every remote call. Its Columns, Data and NumRows reflect only
    ''' the latest ExecuteProcedure, so each result must be read before the next call.
    ''' </summary>
    Private m_oMUGPDACommXML As clsMUGPDACommXML = New clsMUGPDACommXML()
    ''' <summary>
    ''' Enabled field definitions in the order the server returned them. This collection drives both
    ''' the layout and the criteria save, and it is handed to frmSelect.
    ''' </summary>
    Private m_cPalmFields As Collection
    ''' <summary>
    ''' Input control for each field, keyed by the field's Tag; GetLayoutInputValue reads the values
    ''' back by that key.
    ''' </summary>
    Private m_cControls As Hashtable
    ''' <summary>
    ''' True only when the fingerprint-field query returned exactly one row; this flag gates the
    ''' finger search menu.
    ''' </summary>
    Private m_bFingerprintCaptureFieldsDefined As Boolean
    Private m_oFingerprintImageField As clsPalmField = Nothing
    ''' <summary>
    ''' Supplies the hardware name that RefreshSearchScreen uses to choose the row spacing.
    ''' </summary>
    Private m_oDevice As clsDevice = New clsDevice
    ''' <summary>
    ''' InputPanel state recorded at first load and restored when the form closes.
    ''' </summary>
    Private m_bInputPanelEnabled As Boolean
    ''' <summary>
    ''' Lets the Load setup run only once per form instance.
    ''' </summary>
    Private m_bFirstLoad As Boolean = True

    ''' <summary>
    ''' Status window shown during remote work; every path that shows it hides it again before a
    ''' message box appears.
    ''' </summary>
    Private m_oMUGPDADisplayStatus As clsMUGPDADisplayStatus = New clsMUGPDADisplayStatus()

    ''' <summary>
    ''' Message from the last failure, shown by the timer and button handlers.
    ''' </summary>
    Private m_sLastError As String
#End Region

#Region "Properties"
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
    ''' <summary>
    ''' A nonzero id set before setup makes CreateNewSearch reuse it instead of creating a new
    ''' search.
    ''' </summary>
    Public Property SearchId() As Long
        Get
            SearchId = m_lSearchId
        End Get
        Set(ByVal Value As Long)
            m_lSearchId = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as a Long over a Boolean field. Under Option Strict Off any nonzero value stores
    ''' True, and reading True back yields -1.
    ''' </summary>
    Public Property Local() As Long
        Get
            Local = m_bLocal
        End Get
        Set(ByVal Value As Long)
            m_bLocal = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Blocks until the form closes; all work starts from Load and the timer.
    ''' </summary>
    Public Sub Display()
        ShowDialog()
    End Sub
    ''' <summary>
    ''' Later Load events return immediately, so the InputPanel state is captured only once.
    ''' </summary>
    Private Sub frmRetrieve_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If m_bFirstLoad = False Then
            Exit Sub
        End If

        m_bFirstLoad = False
        m_bInputPanelEnabled = InputPanel1.Enabled

        ' The actions stay disabled until DisplayInit succeeds, so Find cannot run before the
        ' fields and the search id exist.
        btnFind.Enabled = False
        btnReset.Enabled = False
        mnuFingerSearch.Enabled = False

        ' A 100 ms delay lets the form appear before the slow remote calls begin.
        Timer1.Interval = 100
        Timer1.Enabled = True

    End Sub
    ''' <summary>
    ''' The timer is switched off first, so each Load or Reset produces exactly one setup run.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Dim nDisplayInitResult As Integer
        Timer1.Enabled = False
        Dim oSelectForm As frmSelect = New frmSelect()

        nDisplayInitResult = DisplayInit()

        ' On failure the form stays open with Find and Reset still disabled; Cancel remains
        ' usable.
        If nDisplayInitResult <> 0 Then
            MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
        Else
            ' In local mode DisplayInit did no remote work. frmSelect receives only the Local
            ' flag, and the cancel path then closes this form.
            If m_bLocal Then
                'If local, run the search form immediately
                With oSelectForm
                    .Local = m_bLocal
                    .Display()
                End With
                'Standard cancel cleanup
                btnCancel_Click(New System.Object(), New System.EventArgs())
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs setup in a fixed order: field definitions, then the search id, then the screen. The
    ''' layout needs m_cPalmFields, and saving criteria needs the search id. A nonzero result from
    ''' any step stops the sequence; that step has already set m_sLastError.
    ''' </summary>
    Private Function DisplayInit() As Integer
        On Error GoTo ErrorHandler

        Dim nRetError As Integer = 1

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Initializing")

        If m_bLocal Then
            'Form is being called locally, so we don't need to do any PDA-specific stuff
            m_oMUGPDADisplayStatus.HideStatus()
            Return 0
        End If

        ' Enabling the InputPanel shrinks the usable area, so the controls are repositioned before
        ' the layout is built.
        DisplayInputPanel()

        If RetrievePalmFields() <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            Return nRetError
        End If

        If CreateNewSearch() <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            Return nRetError
        End If

        ' The status text changes before the layout build, which can take a while with many
        ' fields.
        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Initializing Screen")

        If RefreshSearchScreen() <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            Return nRetError
        End If

        ' Find and Reset are enabled only after a complete successful run.
        btnFind.Enabled = True
        btnReset.Enabled = True

        ' The finger search menu follows the flag set by RetrievePalmFields, so it stays disabled
        ' unless a fingerprint field was found.
        mnuFingerSearch.Enabled = m_bFingerprintCaptureFieldsDefined

        m_oMUGPDADisplayStatus.HideStatus()

        Return 0
ErrorHandler:
        m_oMUGPDADisplayStatus.HideStatus()
        m_sLastError = "frmRetrieve.DisplayInit: " & Err.Number & " - " & Err.Description
        Return nRetError
    End Function

    Private Sub DisplayInputPanel()
        InputPanel1.Enabled = True
        PlaceControls()
    End Sub
    ''' <summary>
    ''' Gets the working area left free by the InputPanel from the display helper, places the three
    ''' buttons 8 pixels above its bottom edge, and fills the space above them with the tab control.
    ''' </summary>
    Private Sub PlaceControls()
        Dim oDisplayForm As New MUGPDADisplayForm.clsMUGPDADisplayForm()
        Dim nLeft As Long, nTop As Long, nWidth As Long, nHeight As Long
        oDisplayForm.GetWorkingDimensions(Me, nTop, nLeft, nHeight, nWidth, InputPanel1)
        ' Example: with nTop 0, nHeight 268 and a button height of 20, the buttons sit at 240 and
        ' the tabs span 0 to 232.
        btnCancel.Top = nTop + nHeight - (btnCancel.Height + 8)
        btnFind.Top = btnCancel.Top
        btnReset.Top = btnCancel.Top

        tabLayout.Top = nTop
        tabLayout.Height = btnCancel.Top - tabLayout.Top - 8

        ' Lets the form repaint the moved controls before the remote calls that follow.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Loads the database's field definitions into m_cPalmFields and fetches the code list of each
    ''' single-select field. It then looks up the optional fingerprint image field. It returns 1
    ''' with m_sLastError set if a call fails or no fields are defined.
    ''' </summary>
    Private Function RetrievePalmFields() As Integer
        On Error GoTo ErrorHandler
        Dim nRetError As Integer = 1
        Dim cParams As Collection = New Collection
        Dim nResult As Integer
        Dim nLoop, nRows, nColumnCount As Long
        Dim sColumns(), sData() As String
        Dim nColumnPF_IDs, nColumnF_IDs, nColumnFieldTypeCodes As Long
        Dim nColumnPrompts, nColumnDisabled, nColumnDisplayOrders As Long
        Dim nOffset As Long
        Dim oPalmField As clsPalmField
        Dim nColumnTags, nColumnCTIDs, nColumnMaxLens As Long

        ' Field definitions are selected by D_ID alone.
        cParams.Add(New clsCommDBParam("D_ID", 0, False, m_sD_ID))

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
        End With

        ' The number passed matches the count of parameters built. Result rows arrive as one flat
        ' sData array, and each value is found by adding a column position to the row's offset.
        nResult = m_oMUGPDACommXML.ExecuteProcedure("PalmFieldsRetrieveByDB", True, False, 1, cParams)

        If nResult <> 0 Then
            m_sLastError = m_oMUGPDACommXML.LastError()
            Return nRetError
        End If

        ' An empty result counts as failure, so the form never shows a screen without fields.
        If m_oMUGPDACommXML.NumRows() = 0 Then
            m_sLastError = "There are no Palm Fields defined for this Database."
            Return nRetError
        End If

        sColumns = m_oMUGPDACommXML.Columns()
        sData = m_oMUGPDACommXML.Data()
        nRows = m_oMUGPDACommXML.NumRows()
        nColumnCount = UBound(sColumns) 'Zero-Based

        ' Each column position is FindIndex's result minus one, looked up by name so the column
        ' order in the result does not matter.
        nColumnPF_IDs = FindIndex(sColumns, "PF_ID") - 1
        nColumnF_IDs = FindIndex(sColumns, "F_ID") - 1
        nColumnFieldTypeCodes = FindIndex(sColumns, "FieldTypeCode") - 1
        nColumnPrompts = FindIndex(sColumns, "Prompt") - 1
        nColumnDisabled = FindIndex(sColumns, "Disabled") - 1
        nColumnDisplayOrders = FindIndex(sColumns, "DisplayOrder") - 1
        nColumnTags = FindIndex(sColumns, "Tag") - 1
        nColumnCTIDs = FindIndex(sColumns, "CT_ID") - 1
        nColumnMaxLens = FindIndex(sColumns, "MaxLen") - 1

        m_cPalmFields = New Collection

        For nLoop = 0 To nRows - 1
            ' The row offset is the row number times nColumnCount; for example, row 2 with
            ' nColumnCount 9 starts at index 18.
            nOffset = nLoop * nColumnCount

            oPalmField = New clsPalmField
            With oPalmField
                .PF_ID = sData(nOffset + nColumnPF_IDs)
                .F_ID = sData(nOffset + nColumnF_IDs)
                .FieldTypeCode = sData(nOffset + nColumnFieldTypeCodes)
                .Prompt = sData(nOffset + nColumnPrompts)
                .Disabled = sData(nOffset + nColumnDisabled)
                .DisplayOrder = sData(nOffset + nColumnDisplayOrders)
                .Tag = sData(nOffset + nColumnTags)
                .CT_ID = sData(nOffset + nColumnCTIDs)
                .MaxLen = sData(nOffset + nColumnMaxLens)
            End With
            ' Disabled fields are left out entirely, so they get no control and no criterion.
            If oPalmField.Disabled = 0 Then
                If oPalmField.FieldTypeCode = "SingleSelectList" Then
                    ' Codes is a property passed ByRef, so VB copies the new collection back into
                    ' the field after the call. A failure here aborts the whole load and leaves
                    ' m_cPalmFields partly filled.
                    nResult = RetrieveFieldCodes(oPalmField.CT_ID, oPalmField.Codes)
                    If nResult <> 0 Then
                        Return nRetError
                    End If
                End If
                m_cPalmFields.Add(oPalmField)
            End If
        Next nLoop

        ' The second query reuses the comm object, so the field results above are no longer
        ' readable after it.
        cParams = New Collection

        cParams.Add(New clsCommDBParam("D_ID", 0, False, m_sD_ID))

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
        End With

        nResult = m_oMUGPDACommXML.ExecuteProcedure("PalmFingerFieldsRetrieve", True, False, 1, cParams)

        If nResult <> 0 Then
            m_sLastError = m_oMUGPDACommXML.LastError()
            Return nRetError
        End If

        sColumns = m_oMUGPDACommXML.Columns()
        sData = m_oMUGPDACommXML.Data()
        nRows = m_oMUGPDACommXML.NumRows()

        m_bFingerprintCaptureFieldsDefined = False

        ' Only a single row counts. With no rows or several rows the flag stays False and the
        ' fingerprint menu stays disabled. The indices address the first row directly, without an
        ' offset.
        If nRows = 1 Then
            m_oFingerprintImageField = New clsPalmField
            With m_oFingerprintImageField
                .F_ID = sData(FindIndex(sColumns, "ImageF_ID") - 1)
                .Prompt = sData(FindIndex(sColumns, "ImagePrompt") - 1)
                .Tag = sData(FindIndex(sColumns, "ImageTag") - 1)
                .D_ID = sData(FindIndex(sColumns, "ImageD_ID") - 1)
            End With

            m_bFingerprintCaptureFieldsDefined = True
        End If

        Return 0

ErrorHandler:
        m_sLastError = "frmRetrieve.RetrievePalmFields: " & Err.Number & " - " & Err.Description
        Return nRetError
    End Function

    ''' <summary>
    ''' Fills cCodes with the enabled codes of one code table for the current site, in the order the
    ''' procedure returns them.
    ''' </summary>
    Private Function RetrieveFieldCodes(ByVal sCT_ID As String, ByRef cCodes As Collection) As Integer
        On Error GoTo ErrorHandler

        Dim nRetError As Integer = 1
        Dim cParams As Collection = New Collection
        Dim nResult As Integer
        Dim nLoop, nRows, nColumnCount As Long
        Dim sColumns(), sData() As String
        Dim nColumnC_IDs, nColumnCodes, nColumnDisabled As Long
        Dim nColumnDescriptions As Long
        Dim nOffset As Long
        Dim oCode As clsCode

        ' The site is sent as LocationCode, so the list depends on which site the form was opened
        ' for.
        cParams.Add(New clsCommDBParam("LocationCode", 0, False, m_sSite))
        cParams.Add(New clsCommDBParam("CT_ID", 1, False, sCT_ID))

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
        End With

        nResult = m_oMUGPDACommXML.ExecuteProcedure("CodeRetrieveAllSorted", True, False, 2, cParams)

        If nResult <> 0 Then
            m_sLastError = m_oMUGPDACommXML.LastError()
            Return nRetError
        End If

        sColumns = m_oMUGPDACommXML.Columns()
        sData = m_oMUGPDACommXML.Data()
        nRows = m_oMUGPDACommXML.NumRows()
        nColumnCount = UBound(sColumns) 'Zero-Based

        nColumnC_IDs = FindIndex(sColumns, "C_ID") - 1
        nColumnCodes = FindIndex(sColumns, "Code") - 1
        nColumnDescriptions = FindIndex(sColumns, "Description") - 1
        nColumnDisabled = FindIndex(sColumns, "Disabled") - 1

        ' A fresh collection replaces whatever the caller passed, so a failure before this point
        ' leaves the caller's collection untouched.
        cCodes = New Collection

        For nLoop = 0 To nRows - 1
            nOffset = nLoop * nColumnCount

            oCode = New clsCode
            With oCode
                .C_ID = sData(nOffset + nColumnC_IDs)
                .Code = sData(nOffset + nColumnCodes)
                .Description = sData(nOffset + nColumnDescriptions)
                .Disabled = sData(nOffset + nColumnDisabled)
            End With
            ' Codes whose Disabled value is nonzero are skipped.
            If oCode.Disabled = 0 Then
                cCodes.Add(oCode)
            End If
        Next nLoop

        Return 0

ErrorHandler:
        m_sLastError = "frmRetrieve.RetrieveFieldCodes: " & Err.Number & " - " & Err.Description
        Return nRetError
    End Function

    ''' <summary>
    ''' Asks the server for a new search row under Top_D_ID only when no id is held. Otherwise it
    ''' returns 0 at once, which is how Reset keeps the same search.
    ''' </summary>
    Private Function CreateNewSearch() As Integer
        On Error GoTo ErrorHandler
        Dim sSearchId As String = ""
        Dim nResult As Integer
        Dim cParams As Collection
        Dim sCodeBlock As String

        CreateNewSearch = 1

        If m_lSearchId = 0 Then
            ' sCodeBlock records which stage was reached, so the error message names the failing
            ' step.
            sCodeBlock = "param"
            cParams = New Collection
            cParams.Add(New clsCommDBParam("Top_D_ID", 1, False, m_sTop_D_ID))
            ' Position 2 is sent with an empty value and read back after the call.
            cParams.Add(New clsCommDBParam("SearchId", 2, False, sSearchId, , True))

            sCodeBlock = "ex"
            With m_oMUGPDACommXML
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
            End With

            ' A failed call leaves m_lSearchId at 0, so the next Reset tries to create the search
            ' again.
            nResult = m_oMUGPDACommXML.ExecuteProcedure("SearchsCreate", False, True, 2, cParams)
            If nResult <> 0 Then
                m_sLastError = m_oMUGPDACommXML.LastError()
                m_lSearchId = 0
                Return 1
            End If

            sCodeBlock = "save 1"
            Dim oCommDBParam As clsCommDBParam
            ' GetParameter fills oCommDBParam with parameter 2 after execution; its Value becomes
            ' the new search id.
            m_oMUGPDACommXML.GetParameter(2, oCommDBParam)

            sCodeBlock = "save 2 : '" & oCommDBParam.Value.ToString & "'"

            sSearchId = oCommDBParam.Value

            sCodeBlock = "save 3 : '" & sSearchId & "'"
            ' The String to Long conversion is implicit under Option Strict Off. A non-numeric
            ' value raises an error that reaches ErrorHandler with stage "save 3".
            m_lSearchId = sSearchId
        End If

        Return 0
ErrorHandler:
        m_sLastError = "frmRetrieve.CreateNewSearch (" & sCodeBlock & "): " & Err.Number & " - " & Err.Description
        Return 1
    End Function
    ''' <summary>
    ''' Rebuilds the input screen from m_cPalmFields. Each field gets one row, with the prompt on
    ''' the left half and the input on the right, and a new numbered tab page starts when the
    ''' current one is full.
    ''' </summary>
    Private Function RefreshSearchScreen() As Integer
        On Error GoTo ErrorHandler
        Dim nRetError As Integer = 1
        Dim nResult As Integer
        Dim nY As Long = 5
        Dim nLoop As Long
        Dim nTabPageCount As Long
        Dim oTabPage As TabPage
        Dim nLeftInputX As Long
        Dim sErrStr As String
        Dim oControl As Control
        Dim nWidth As Long
        Dim nHeight As Long = 24
        Dim nLeftX As Long = 5
        Dim nPrevY As Long
        Dim oPalmField As clsPalmField

        ' Clearing the old pages lets Reset rebuild without duplicates, and m_cControls is
        ' recreated to match.
        tabLayout.Controls.Clear()

        m_cControls = New Hashtable

        nTabPageCount = 1
        oTabPage = New TabPage
        oTabPage.Text = nTabPageCount.ToString

        tabLayout.Controls.Add(oTabPage)

        ' Example: a page 240 wide gives nWidth 110, so prompts sit at x 5 and inputs at x 120.
        nWidth = (oTabPage.Width / 2) - 10

        nLeftInputX = nLeftX + nWidth + 5

        nPrevY = nY

        For nLoop = 1 To m_cPalmFields.Count
            oPalmField = m_cPalmFields.Item(nLoop)

            ' Prompt and input helpers return nonzero with an error string, which becomes
            ' m_sLastError and stops the build.
            nResult = DisplayLayoutPrompt(oPalmField, oTabPage, New Point(nLeftX, nY), New Size(nWidth, nHeight), sErrStr)
            If nResult <> 0 Then
                m_sLastError = sErrStr
                Return nRetError
            End If

            nResult = DisplayLayoutInput(oPalmField, oTabPage, New Point(nLeftInputX, nY), New Size(nWidth, nHeight), oControl, sErrStr)
            If nResult <> 0 Then
                m_sLastError = sErrStr
                Return nRetError
            End If

            ' Only the first field's input receives focus.
            If nLoop = 1 Then
                oControl.Focus()
            End If

            ' Hashtable.Add throws on a repeated Tag, which ends the build through ErrorHandler.
            m_cControls.Add(oPalmField.Tag, oControl)

            ' Rows are spaced 29 pixels apart (24 high plus 5), or 44 on hardware reported as
            ' MC75.
            If m_oDevice.GetHardware() = "MC75" Then
                nY = nY + nHeight + 20
            Else
                nY = nY + nHeight + 5
            End If

            ' A new page starts when the next row would end within one row height of the page
            ' bottom and fields remain. With page height 200 and 29-pixel spacing, rows land at 5
            ' to 150. After that nY is 179, and 179 + 24 = 203 exceeds 176, so the seventh field
            ' goes to page 2 at y 5.
            If nY + nHeight > oTabPage.Height - nHeight And nLoop < m_cPalmFields.Count Then
                nTabPageCount = nTabPageCount + 1
                oTabPage = New TabPage
                oTabPage.Text = nTabPageCount.ToString
                tabLayout.Controls.Add(oTabPage)
                nY = nPrevY
            End If
        Next nLoop

        Return 0

ErrorHandler:
        m_sLastError = "frmRetrieve.RefreshSearchScreen: " & Err.Number & " - " & Err.Description
        Return nRetError
    End Function

    ''' <summary>
    ''' Deletes the server search row only when the form is top-level and holds an id. The id is
    ''' cleared afterwards whatever the call returned, so a second call does nothing.
    ''' </summary>
    Private Function DeleteExistingSearch() As Integer
        On Error GoTo ErrorHandler
        Dim nResult As Integer
        Dim cParams As Collection
        Dim nRetError As Integer = 1

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Performing Cleanup")

        If m_sParent_D_ID = "" AndAlso m_lSearchId > 0 Then
            cParams = New Collection
            cParams.Add(New clsCommDBParam("SearchId", 1, False, CStr(m_lSearchId)))
            With m_oMUGPDACommXML
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
            End With
            nResult = m_oMUGPDACommXML.ExecuteProcedure("SearchsDelete", False, True, 1, cParams)
            m_lSearchId = 0
        End If

        m_oMUGPDADisplayStatus.HideStatus()

        Return 0
ErrorHandler:
        m_oMUGPDADisplayStatus.HideStatus()

        m_sLastError = "frmRetrieve.DeleteExistingSearch: " & Err.Number & " - " & Err.Description
        Return nRetError
    End Function

    ''' <summary>
    ''' Restarts setup through the timer with a 10 ms delay. Because m_lSearchId is already set, the
    ''' same search is reused while the fields and layout are reloaded from the server.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        btnFind.Enabled = False
        btnReset.Enabled = False
        Timer1.Interval = 10
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Saves the entered criteria under the current search, then opens frmSelect with the same
    ''' connection, ids and field data. When Parent_D_ID is set, nothing opens after the save.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFind.Click
        On Error GoTo ErrorHandler
        Dim oSelectForm As New frmSelect

        m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Searching")

        ' A failed save shows the message and leaves the inputs as typed so they can be corrected.
        If SaveSearchValues() <> 0 Then
            m_oMUGPDADisplayStatus.HideStatus()
            MsgBox(m_sLastError, MsgBoxStyle.OkOnly, Me.Text)
            Exit Sub
        End If

        m_oMUGPDADisplayStatus.HideStatus()

        If m_sParent_D_ID = "" Then
            With oSelectForm
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
                .UserName = m_sUserName
                .Password = m_sPassword
                .Site = m_sSite
                .SI_ID = m_sSI_ID
                .Top_D_ID = m_sTop_D_ID
                .Parent_D_ID = m_sParent_D_ID
                .D_ID = m_sD_ID
                .SearchId = m_lSearchId
                .PalmFields = m_cPalmFields
                .FingerprintCaptureFieldsDefined = m_bFingerprintCaptureFieldsDefined
                .FingerprintImageField = m_oFingerprintImageField
                .Display()
            End With
        End If

        Exit Sub

ErrorHandler:
        m_oMUGPDADisplayStatus.HideStatus()

        MsgBox("frmRetrieve.btnFind_Click: " & Err.Number & " - " & Err.Description, MsgBoxStyle.OkOnly, Me.Text)
    End Sub
    ''' <summary>
    ''' Replaces this search's stored criteria with the current inputs. Existing rows for SearchId
    ''' and D_ID are deleted first. Each non-blank value is then queued either as a single value or
    ''' as a range, and the queues are sent in batches of 20.
    ''' </summary>
    Private Function SaveSearchValues() As Integer
        On Error GoTo ErrorHandler
        Dim cParams As Collection
        Dim sDateEnd As String
        Dim sSingleFIDs() As String
        Dim sSingleVals() As String
        Dim nSingleCount As Integer
        Dim nCopy As Integer
        Dim nResult As Integer
        Dim oPalmField As clsPalmField
        Dim sSingleVal As String
        Dim sErrStr As String
        Dim nMaxCount As Integer = 20
        ' Arrays declared with upper bound 20 hold 21 slots. A batch is sent once 20 are filled,
        ' so only indices 0 to 19 are used.
        Dim sRangeFIDs(nMaxCount) As String
        Dim sRangeVal1s(nMaxCount) As String
        Dim sRangeVal2s(nMaxCount) As String
        Dim nRangeCount As Integer
        Dim nRetError As Integer = 1

        On Error GoTo ErrorHandler

        ReDim sSingleFIDs(nMaxCount)
        ReDim sSingleVals(nMaxCount)

        cParams = New Collection

        cParams.Add(New clsCommDBParam("SearchId", 1, False, CStr(m_lSearchId)))
        cParams.Add(New clsCommDBParam("D_ID", 2, False, m_sD_ID))

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
        End With

        nResult = m_oMUGPDACommXML.ExecuteProcedure("SearchsDeleteByD_ID", False, True, 2, cParams)

        If nResult <> 0 Then
            m_sLastError = m_oMUGPDACommXML.LastError()
            m_lSearchId = 0
            Return nRetError
        End If

        nSingleCount = 0
        nRangeCount = 0

        For Each oPalmField In m_cPalmFields
            ' Each value is read from the field's control by Tag and trimmed; blank values add no
            ' criterion.
            nResult = GetLayoutInputValue(m_cControls, oPalmField.Tag, oPalmField.FieldTypeCode, sSingleVal, sErrStr)

            If nResult <> 0 Then
                m_sLastError = sErrStr
                Return nRetError
            End If

            sSingleVal = Trim(sSingleVal)
            If sSingleVal <> "" Then
                If oPalmField.FieldTypeCode = "SingleSelectList" Then
                    sSingleFIDs(nSingleCount) = oPalmField.F_ID
                    sSingleVals(nSingleCount) = sSingleVal

                    nSingleCount = nSingleCount + 1

                    ' A full batch is sent straight away: 2 leading parameters plus 20 pairs make
                    ' the 42 passed to SearchsInsert.
                    If nSingleCount = nMaxCount Then
                        cParams = New Collection

                        cParams.Add(New clsCommDBParam("SearchId", 1, False, CStr(m_lSearchId)))
                        cParams.Add(New clsCommDBParam("NumberInserting", 2, False, CStr(nSingleCount)))

                        For nCopy = 0 To nSingleCount - 1
                            ' Pair positions run from 3 and 4 for the first value up to 41 and 42
                            ' for the twentieth.
                            cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1, nCopy * 2 + 3, False, sSingleFIDs(nCopy)))
                            cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val", nCopy * 2 + 4, False, sSingleVals(nCopy)))
                        Next nCopy

                        With m_oMUGPDACommXML
                            .CommURL = m_sCommURL
                            .SQLServer = m_sSQLServer
                            .DSN = m_sDSN
                            .DBUserName = m_sDBUserName
                            .DBPassword = m_sDBPassword
                        End With
                        nResult = m_oMUGPDACommXML.ExecuteProcedure("SearchsInsert", False, True, 42, cParams)
                        If nResult <> 0 Then
                            m_sLastError = m_oMUGPDACommXML.LastError()
                            Return nRetError
                        End If
                        nSingleCount = 0
                    End If
                ElseIf oPalmField.FieldTypeCode = "Date" Or oPalmField.FieldTypeCode = "DateTime" Or _
                    oPalmField.FieldTypeCode = "Numeric" Then
                    ' sDateEnd starts empty, so the end of the range always comes from SetValue2
                    ' applied to the entered value and field type.
                    sDateEnd = ""

                    If Len(sDateEnd) = 0 Or sDateEnd = "" Then
                        sDateEnd = SetValue2(sSingleVal, oPalmField.FieldTypeCode)
                    End If

                    ' For Numeric fields both the entered value and the derived end must parse as
                    ' numbers; for Date and DateTime fields they must parse as dates. Otherwise
                    ' the save stops with a message naming the field's Tag.
                    If oPalmField.FieldTypeCode = "Numeric" Then
                        If Not IsNumeric(sSingleVal) Then
                            m_sLastError = "Please check the search criteria (" & oPalmField.Tag & ")"
                            Return nRetError
                        End If
                        If Not IsNumeric(sDateEnd) Then
                            m_sLastError = "Please check the search criteria (" & oPalmField.Tag & ")"
                            Return nRetError
                        End If
                    End If
                    If oPalmField.FieldTypeCode = "Date" Or oPalmField.FieldTypeCode = "DateTime" Then
                        If Not IsDate(sSingleVal) Then
                            m_sLastError = "Please check the search criteria (" & oPalmField.Tag & ")"
                            Return nRetError
                        End If
                        If Not IsDate(sDateEnd) Then
                            m_sLastError = "Please check the search criteria (" & oPalmField.Tag & ")"
                            Return nRetError
                        End If
                    End If

                    ' For DateTime fields, after both checks pass, the end value is passed through
                    ' SetDTValue2 together with the start value.
                    If oPalmField.FieldTypeCode = "DateTime" Then
                        sDateEnd = SetDTValue2(sSingleVal, sDateEnd)
                    End If

                    sRangeFIDs(nRangeCount) = oPalmField.F_ID
                    sRangeVal1s(nRangeCount) = sSingleVal
                    sRangeVal2s(nRangeCount) = sDateEnd

                    nRangeCount = nRangeCount + 1

                    ' Range batches carry three values per field: 2 leading parameters plus 20
                    ' triples make 62. Positions run 3, 4, 5 for the first field up to 60, 61, 62
                    ' for the twentieth.
                    If nRangeCount = nMaxCount Then
                        cParams = New Collection

                        cParams.Add(New clsCommDBParam("SearchId", 1, False, CStr(m_lSearchId)))
                        cParams.Add(New clsCommDBParam("NumberInserting", 2, False, CStr(nRangeCount)))

                        For nCopy = 0 To nRangeCount - 1
                            cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1, nCopy * 3 + 3, False, sRangeFIDs(nCopy)))
                            cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val1", nCopy * 3 + 4, False, sRangeVal1s(nCopy)))
                            cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val2", nCopy * 3 + 5, False, sRangeVal2s(nCopy)))
                        Next nCopy

                        With m_oMUGPDACommXML
                            .CommURL = m_sCommURL
                            .SQLServer = m_sSQLServer
                            .DSN = m_sDSN
                            .DBUserName = m_sDBUserName
                            .DBPassword = m_sDBPassword
                        End With
                        nResult = m_oMUGPDACommXML.ExecuteProcedure("SearchsRangeInsert", False, True, 62, cParams)
                        If nResult <> 0 Then
                            m_sLastError = m_oMUGPDACommXML.LastError()
                            Return nRetError
                        End If
                        nRangeCount = 0
                    End If
                ElseIf oPalmField.FieldTypeCode = "Alphanumeric" Or oPalmField.FieldTypeCode = "YesNo" Then
                    ' YesNo accepts only the strings 0 and 1; Alphanumeric accepts any non-blank
                    ' text.
                    If oPalmField.FieldTypeCode = "YesNo" Then
                        If sSingleVal <> "0" And sSingleVal <> "1" Then
                            m_sLastError = "Please check the search criteria (" & oPalmField.Tag & ")"
                            Return nRetError
                        End If
                    End If

                    sSingleFIDs(nSingleCount) = oPalmField.F_ID
                    sSingleVals(nSingleCount) = sSingleVal

                    nSingleCount = nSingleCount + 1

                    If nSingleCount = nMaxCount Then
                        cParams = New Collection

                        cParams.Add(New clsCommDBParam("SearchId", 1, False, CStr(m_lSearchId)))
                        cParams.Add(New clsCommDBParam("NumberInserting", 2, False, CStr(nSingleCount)))

                        For nCopy = 0 To nSingleCount - 1
                            cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1, nCopy * 2 + 3, False, sSingleFIDs(nCopy)))
                            cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val", nCopy * 2 + 4, False, sSingleVals(nCopy)))
                        Next nCopy

                        With m_oMUGPDACommXML
                            .CommURL = m_sCommURL
                            .SQLServer = m_sSQLServer
                            .DSN = m_sDSN
                            .DBUserName = m_sDBUserName
                            .DBPassword = m_sDBPassword
                        End With
                        nResult = m_oMUGPDACommXML.ExecuteProcedure("SearchsInsert", False, True, 42, cParams)
                        If nResult <> 0 Then
                            m_sLastError = m_oMUGPDACommXML.LastError()
                            Return nRetError
                        End If
                        nSingleCount = 0
                    End If
                Else
                    ' Any other field type stops the save, and batches already sent stay on the
                    ' server.
                    m_sLastError = "Unhandled FieldTypeCode (" & oPalmField.FieldTypeCode & "): " & oPalmField.Tag
                    Return nRetError
                End If
            End If
        Next

        ' Sends the remaining single values. The procedure always receives 20 pairs, so unused
        ' slots repeat the first F_ID with an empty value; for example, 3 values fill pairs 1 to 3
        ' and pairs 4 to 20 are padding.
        If nSingleCount > 0 Then
            cParams = New Collection

            cParams.Add(New clsCommDBParam("SearchId", 1, False, CStr(m_lSearchId)))
            cParams.Add(New clsCommDBParam("NumberInserting", 2, False, CStr(nSingleCount)))

            For nCopy = 0 To nSingleCount - 1
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1, nCopy * 2 + 3, False, sSingleFIDs(nCopy)))
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val", nCopy * 2 + 4, False, sSingleVals(nCopy)))
            Next nCopy

            For nCopy = nSingleCount To nMaxCount - 1
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1, nCopy * 2 + 3, False, sSingleFIDs(0)))
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val", nCopy * 2 + 4, False, ""))
            Next nCopy

            With m_oMUGPDACommXML
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
            End With
            nResult = m_oMUGPDACommXML.ExecuteProcedure("SearchsInsert", False, True, 42, cParams)
            If nResult <> 0 Then
                m_sLastError = m_oMUGPDACommXML.LastError()
                Return nRetError
            End If
            nSingleCount = 0
        End If

        ' Ranges are padded the same way: unused slots get empty start and end values with the
        ' first range's F_ID.
        If nRangeCount > 0 Then
            cParams = New Collection

            cParams.Add(New clsCommDBParam("SearchId", 1, False, CStr(m_lSearchId)))
            cParams.Add(New clsCommDBParam("NumberInserting", 2, False, CStr(nRangeCount)))

            For nCopy = 0 To nRangeCount - 1
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1, nCopy * 3 + 3, False, sRangeFIDs(nCopy)))
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val1", nCopy * 3 + 4, False, sRangeVal1s(nCopy)))
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val2", nCopy * 3 + 5, False, sRangeVal2s(nCopy)))
            Next nCopy

            For nCopy = nRangeCount To nMaxCount - 1
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1, nCopy * 3 + 3, False, sRangeFIDs(0)))
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val1", nCopy * 3 + 4, False, ""))
                cParams.Add(New clsCommDBParam("F_ID" & nCopy + 1 & "Val2", nCopy * 3 + 5, False, ""))
            Next nCopy

            With m_oMUGPDACommXML
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
            End With
            nResult = m_oMUGPDACommXML.ExecuteProcedure("SearchsRangeInsert", False, True, 62, cParams)
            If nResult <> 0 Then
                m_sLastError = m_oMUGPDACommXML.LastError()
                Return nRetError
            End If
            nRangeCount = 0
        End If

        Return 0
ErrorHandler:
        m_sLastError = "frmRetrieve.SaveSearchValues: " & Err.Number & " - " & Err.Description
        Return nRetError
    End Function

    ''' <summary>
    ''' Captures one fingerprint through the import UI, searches for matching records, and opens
    ''' frmSelect with the returned record ids instead of typed criteria.
    ''' </summary>
    Private Sub mnuFingerSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuFingerSearch.Click
        On Error GoTo ErrorHandler
        Dim oSelectForm As New frmSelect
        Dim nResult As Integer
        Dim oResponse As System.Windows.Forms.DialogResult
        Dim oFingerImage() As Byte
        Dim nImageType As MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType
        Dim sFinger As String
        Dim nRIDsCount As Integer
        Dim sRIDs() As String

        '*****************************************************************
        '*** This function handles (single) finger capture, and a      ***
        '*** SearchFinger call for ONLY ONE FINGER!                    ***
        '*****************************************************************

        Dim oImportUI As MUGPDAImportUI.clsImportUI = New MUGPDAImportUI.clsImportUI()

        With oImportUI
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
            .UserName = m_sUserName
            .Password = m_sPassword
            .Site = m_sSite
            .SI_ID = m_sSI_ID
            .Top_D_ID = m_sTop_D_ID
            ' The import UI gets this form's D_ID as its parent and the fingerprint field's own
            ' D_ID and F_ID, and it returns the image as bytes instead of storing it.
            .Parent_D_ID = m_sD_ID
            .D_ID = m_oFingerprintImageField.D_ID
            .F_ID = m_oFingerprintImageField.F_ID
            .ReturnImageByteArrayToCaller = True
            .ImageType = MUGPDAIFImportUI.clsIFImportUI.MUGPDAImageType.ImageTypeFPF
            .DisplayType = MUGPDAImportUI.clsImportUI.MUGPDAImportType.ImportTypeFPFRetrieveUsers
            ' Leaving the capture screen without an image returns to the form unchanged.
            If .Display() = False Then
                Exit Sub
            End If
        End With

        oFingerImage = oImportUI.ImageByteArray()
        nImageType = oImportUI.ImageType()
        sFinger = oImportUI.Finger

        oResponse = DialogResult.Retry

        nResult = 1
        ' nResult starts at 1, so the loop runs at least once. It repeats while searches fail and
        ' the user chooses Retry, reusing the same captured image.
        Do Until nResult = 0 Or oResponse <> DialogResult.Retry
            m_oMUGPDADisplayStatus.DisplayStatus(Me.Text, "Searching")

            nResult = DoFingerSearch(oFingerImage, oImportUI.GetImageTypeFileExtension(), sFinger, nRIDsCount, sRIDs)

            If nResult <> 0 Then
                m_oMUGPDADisplayStatus.HideStatus()
                oResponse = MsgBox(m_sLastError, MsgBoxStyle.RetryCancel, Me.Text)
            End If
        Loop

        m_oMUGPDADisplayStatus.HideStatus()

        ' Cancelling after a failed search ends here without opening frmSelect.
        If nResult <> 0 Then
            Exit Sub
        End If

        If m_sParent_D_ID = "" Then
            With oSelectForm
                .CommURL = m_sCommURL
                .SQLServer = m_sSQLServer
                .DSN = m_sDSN
                .DBUserName = m_sDBUserName
                .DBPassword = m_sDBPassword
                .UserName = m_sUserName
                .Password = m_sPassword
                .Site = m_sSite
                .SI_ID = m_sSI_ID
                .Top_D_ID = m_sTop_D_ID
                .Parent_D_ID = m_sParent_D_ID

                .D_ID = m_sD_ID
                .SearchId = m_lSearchId
                .PalmFields = m_cPalmFields
                .FingerprintCaptureFieldsDefined = m_bFingerprintCaptureFieldsDefined
                .FingerprintImageField = m_oFingerprintImageField

                ' FingerSearch mode hands frmSelect the matched record ids and their count in
                ' place of the saved criteria.
                .FingerSearch = True
                .FingerSearchRIDs = sRIDs
                .FingerSearchRIDsCount = nRIDsCount

                .Display()

            End With
        End If

        Exit Sub

ErrorHandler:
        m_oMUGPDADisplayStatus.HideStatus()
        MsgBox("frmRetrieve.mnuFingerSearch_Click: " & Err.Number & " - " & Err.Description, MsgBoxStyle.OkOnly, Me.Text)
    End Sub

    ''' <summary>
    ''' Runs the fingerprint search through the comm object for the current site, user and Top_D_ID.
    ''' sRIDs and iRIDsCount are filled through ByRef, and on failure the function returns 1 with a
    ''' prefixed message.
    ''' </summary>
    Private Function DoFingerSearch(ByRef oFingerImage() As Byte, ByVal sFileType As String, ByVal sFinger As String, ByRef iRIDsCount As Integer, ByRef sRIDs() As String) As Integer
        On Error GoTo ErrorHandler
        Dim nRetError As Integer = 1
        Dim nResult As Integer

        With m_oMUGPDACommXML
            .CommURL = m_sCommURL
            .SQLServer = m_sSQLServer
            .DSN = m_sDSN
            .DBUserName = m_sDBUserName
            .DBPassword = m_sDBPassword
        End With

        nResult = m_oMUGPDACommXML.SearchFingerprint(m_sSite, m_sUserName, m_sTop_D_ID, sFinger, sFileType, oFingerImage, sRIDs, iRIDsCount)

        If nResult <> 0 Then
            m_sLastError = "Unable to complete search process: " & m_oMUGPDACommXML.LastError()
            Return nRetError
        End If

        Return 0
ErrorHandler:
        m_sLastError = "frmCapture.DoFingerSearch: " & Err.Number & " - " & Err.Description
        Return nRetError
    End Function

    ''' <summary>
    ''' Cleanup path shared with the local-mode timer: it removes the server search, then closes the
    ''' form whether or not the delete succeeded.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Dim nResult As Integer

        nResult = DeleteExistingSearch()

        Me.Close()
    End Sub

    ''' <summary>
    ''' Restores the InputPanel to the state recorded at first load, since DisplayInputPanel forced
    ''' it on.
    ''' </summary>
    Private Sub frmRetrieve_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        InputPanel1.Enabled = m_bInputPanelEnabled
    End Sub
End Class
