' Stand-in for the comm library that runs the server's stored procedures. Each call runs the
' procedure on the MariaDB server named by SQLServer, database DSN, as DBUserName/DBPassword, with
' the parameters matched by name. CommURL, the real library's web address, is kept but not used.
Imports System.Data
Imports MySqlConnector

Namespace MUGPDACommXML

    Public Class clsMUGPDACommXML

        Public CommURL As String
        Public SQLServer As String
        Public DSN As String
        Public DBUserName As String
        Public DBPassword As String

        Private m_sLastError As String = ""
        Private m_sColumns() As String = {""}
        Private m_sData() As String = {}
        Private m_nNumRows As Integer
        Private m_oReturnValue As Object = 0
        Private m_cParams As New Collection

        Public ReadOnly Property LastError() As String
            Get
                Return m_sLastError
            End Get
        End Property

        ''' <summary>
        ''' The value the last call with the return-value flag selected, 0 when it selected none.
        ''' </summary>
        Public ReadOnly Property ReturnValue() As Object
            Get
                Return m_oReturnValue
            End Get
        End Property

        ''' <summary>
        ''' The last result's column names followed by one empty entry, so that UBound gives the
        ''' column count.
        ''' </summary>
        Public Function Columns() As String()
            Return m_sColumns
        End Function

        ''' <summary>
        ''' The last result's values as text, row after row, NULL as "".
        ''' </summary>
        Public Function Data() As String()
            Return m_sData
        End Function

        Public Function NumRows() As Integer
            Return m_nNumRows
        End Function

        ''' <summary>
        ''' The last call's parameter at that position, an output's value filled in; Nothing when
        ''' the call had none there.
        ''' </summary>
        Public Sub GetParameter(ByVal nPosition As Integer, ByRef oParam As clsCommDBParam)
            oParam = Nothing
            For Each oCandidate As clsCommDBParam In m_cParams
                If oCandidate.Position = nPosition Then oParam = oCandidate
            Next
        End Sub

        ''' <summary>
        ''' Runs the procedure. Rows are kept when bReturnsRows is set, the first value of the first
        ''' row as ReturnValue when bReturnValue is set. Returns 0, or 1 with the reason in
        ''' LastError.
        ''' </summary>
        Public Function ExecuteProcedure(ByVal sProcedure As String, ByVal bReturnsRows As Boolean, ByVal bReturnValue As Boolean, ByVal nParamCount As Integer, ByVal cParams As Collection) As Integer
            Dim sColumns As New List(Of String)
            Dim sData As New List(Of String)
            Dim nRows As Integer = 0

            m_sLastError = ""
            m_sColumns = {""}
            m_sData = New String() {}
            m_nNumRows = 0
            m_oReturnValue = 0
            m_cParams = cParams

            Try
                Using oConnection As New MySqlConnection(ConnectionString())
                    oConnection.Open()
                    Using oCommand As New MySqlCommand(sProcedure, oConnection)
                        oCommand.CommandType = CommandType.StoredProcedure
                        For Each oParam As clsCommDBParam In cParams
                            Dim oValue As Object = oParam.Value
                            If oParam.IsNull Then oValue = DBNull.Value
                            Dim oSqlParam As MySqlParameter = oCommand.Parameters.AddWithValue(oParam.Name, oValue)
                            If oParam.IsOutput Then oSqlParam.Direction = ParameterDirection.Output
                        Next

                        Using oReader As MySqlDataReader = oCommand.ExecuteReader()
                            For nColumn As Integer = 0 To oReader.FieldCount - 1
                                sColumns.Add(oReader.GetName(nColumn))
                            Next
                            While oReader.Read()
                                For nColumn As Integer = 0 To oReader.FieldCount - 1
                                    If oReader.IsDBNull(nColumn) Then
                                        sData.Add("")
                                    Else
                                        sData.Add(Convert.ToString(oReader.GetValue(nColumn), Globalization.CultureInfo.InvariantCulture))
                                    End If
                                Next
                                nRows += 1
                            End While
                        End Using

                        For Each oParam As clsCommDBParam In cParams
                            If oParam.IsOutput Then oParam.Value = oCommand.Parameters(oParam.Name).Value
                        Next
                    End Using
                End Using
            Catch ex As Exception
                m_sLastError = sProcedure & ": " & ex.Message
                Return 1
            End Try

            If bReturnsRows Then
                sColumns.Add("")
                m_sColumns = sColumns.ToArray()
                m_sData = sData.ToArray()
                m_nNumRows = nRows
            End If
            If bReturnValue And sData.Count > 0 Then m_oReturnValue = sData(0)
            Return 0
        End Function

        ''' <summary>
        ''' Asks the server for the records of database sTop_D_ID whose stored print of that finger
        ''' matches the image; their R_IDs come back in sRIDs and their count in nRIDsCount.
        ''' </summary>
        Public Function SearchFingerprint(ByVal sSite As String, ByVal sUserName As String, ByVal sTop_D_ID As String, ByVal sFinger As String, ByVal sFileType As String, ByVal oImage() As Byte, ByRef sRIDs() As String, ByRef nRIDsCount As Integer) As Integer
            Dim cParams As New Collection
            cParams.Add(New clsCommDBParam("TopD_ID", 0, False, sTop_D_ID))
            cParams.Add(New clsCommDBParam("Finger", 1, False, sFinger))
            cParams.Add(New clsCommDBParam("Image", 2, False, oImage))

            If ExecuteProcedure("SearchFingerprint", True, False, 3, cParams) <> 0 Then Return 1

            sRIDs = m_sData
            nRIDsCount = m_nNumRows
            Return 0
        End Function

        Private Function ConnectionString() As String
            Dim oBuilder As New MySqlConnectionStringBuilder
            oBuilder.Server = SQLServer
            oBuilder.Database = DSN
            oBuilder.UserID = DBUserName
            oBuilder.Password = DBPassword
            Return oBuilder.ConnectionString
        End Function

    End Class

End Namespace
