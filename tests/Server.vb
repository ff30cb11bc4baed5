Imports MySqlConnector

''' <summary>
''' The stand-in server's rows for a test, and a clsBrateBex pointed at that server.
''' </summary>
Friend Module Server

    ''' <summary>
    ''' Uses the same server, database and credentials that NewBrateBex sets, so rows written here
    ''' are the ones clsBrateBex reads.
    ''' </summary>
    Private Const csConnection As String = "Server=localhost;Database=bratebex;User ID=bratebex;Password=bratebex"

    ''' <summary>
    ''' Top_D_ID and D_ID are both set to the given id. Tests pass integers such as 7, which are
    ''' converted to String.
    ''' </summary>
    Friend Function NewBrateBex(ByVal sD_ID As String) As clsBrateBex
        Dim oBrateBex As New clsBrateBex
        oBrateBex.SQLServer = "localhost"
        oBrateBex.DSN = "bratebex"
        oBrateBex.DBUserName = "bratebex"
        oBrateBex.DBPassword = "bratebex"
        oBrateBex.Site = "HQ"
        oBrateBex.UserName = "admin"
        oBrateBex.Top_D_ID = sD_ID
        oBrateBex.D_ID = sD_ID
        Return oBrateBex
    End Function

    ''' <summary>
    ''' Runs the SQL with @p0, @p1 ... bound to the values, and returns the first value it selects.
    ''' </summary>
    Friend Function Sql(ByVal sSql As String, ByVal ParamArray oValues() As Object) As Object
        Using oConnection As New MySqlConnection(csConnection)
            oConnection.Open()
            Using oCommand As New MySqlCommand(sSql, oConnection)
                ' Values are named by position: the first is @p0, the second @p1. A name used
                ' twice in the SQL, such as @p1 in AddField, binds one value to both places.
                For nValue As Integer = 0 To oValues.Length - 1
                    oCommand.Parameters.AddWithValue("@p" & nValue, oValues(nValue))
                Next
                ' ExecuteScalar gives the first column of the first row. COUNT(*) comes back as a
                ' Long, which is why the tests compare with 0L and 1L.
                Return oCommand.ExecuteScalar()
            End Using
        End Using
    End Function

    Friend Sub ClearTables()
        Sql("DELETE FROM PalmFields; DELETE FROM Codes; DELETE FROM FingerFields; DELETE FROM Searchs; " &
            "DELETE FROM SearchCriteria; DELETE FROM Records; DELETE FROM RecordValues; DELETE FROM UserRights; DELETE FROM Prints")
    End Sub

    Friend Sub AddField(ByVal nD_ID As Integer, ByVal nF_ID As Integer, ByVal sType As String, ByVal sTag As String, Optional ByVal nCT_ID As Object = Nothing, Optional ByVal nDisabled As Integer = 0)
        ' @p1 fills both F_ID and DisplayOrder, so fields appear in F_ID order. MaxLen is always
        ' 20.
        Sql("INSERT INTO PalmFields (D_ID, F_ID, FieldTypeCode, Prompt, Tag, CT_ID, MaxLen, DisplayOrder, Disabled) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 20, @p1, @p6)",
            nD_ID, nF_ID, sType, sTag & " prompt", sTag, nCT_ID, nDisabled)
    End Sub

    Friend Sub AddCode(ByVal nC_ID As Integer, ByVal nCT_ID As Integer, ByVal sDescription As String, Optional ByVal nDisabled As Integer = 0)
        ' Code and Description both take sDescription. LocationCode 'HQ' matches the Site set by
        ' NewBrateBex.
        Sql("INSERT INTO Codes (C_ID, CT_ID, LocationCode, Code, Description, Disabled) VALUES (@p0, @p1, 'HQ', @p2, @p2, @p3)", nC_ID, nCT_ID, sDescription, nDisabled)
    End Sub

    ''' <summary>
    ''' Adds a record of that database with the values given as F_ID, value, F_ID, value ...
    ''' </summary>
    Friend Sub AddRecord(ByVal nR_ID As Integer, ByVal nD_ID As Integer, ByVal ParamArray oValues() As Object)
        Sql("INSERT INTO Records (R_ID, D_ID) VALUES (@p0, @p1)", nR_ID, nD_ID)
        ' Values are read in pairs. For example, AddRecord(1, 7, 1, "Smith", 2, "40") adds two
        ' RecordValues rows, with F_ID 1 holding Smith and F_ID 2 holding 40.
        For nValue As Integer = 0 To oValues.Length - 1 Step 2
            Sql("INSERT INTO RecordValues (R_ID, F_ID, Value) VALUES (@p0, @p1, @p2)", nR_ID, oValues(nValue), oValues(nValue + 1))
        Next
    End Sub

End Module
