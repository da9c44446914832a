' The maker's ToolsFun library, written anew with only the members this page calls.
Namespace Global.ToolsFun
    Public Class WebDateFun
        'the ROC year (western year - 1911) of parDate, or of today, moved by parAddYear
        Public Shared Function GetWorkCYear(ByVal parDate As Object, ByVal parAddYear As Integer) As Integer
            Dim myDate As Date = If(parDate Is Nothing, Today, CDate(parDate))
            Return myDate.Year - 1911 + parAddYear
        End Function
        'a ROC year/month text ("115/02") and a day give the western date text, kept inside the month
        Public Shared Function StrToDate(ByVal parYearMonth As String, ByVal parDay As Integer) As String
            Dim myParts() As String = parYearMonth.Split("/"c, "-"c)
            Dim myYear As Integer = CInt(myParts(0)) + 1911
            Dim myMonth As Integer = CInt(myParts(1))
            Return New Date(myYear, myMonth, Math.Min(parDay, Date.DaysInMonth(myYear, myMonth))).ToString("yyyy/MM/dd")
        End Function
    End Class

    Public Class MsDbFun
        'a new, unopened connection: parConnString when given, else Web.config's parConnName (default "ConnectionString")
        Public Shared Function NewConn(ByVal parConnName As String, ByVal parConnString As String) As SqlClient.SqlConnection
            If parConnString = Nothing Then parConnString = System.Configuration.ConfigurationManager.ConnectionStrings(If(parConnName, "ConnectionString")).ConnectionString
            Return New SqlClient.SqlConnection(parConnString)
        End Function
        'runs parSql on parCn (and parTrn) when given, else on a connection of its own
        Public Shared Function GetDbTable(ByVal parSql As String, ByVal parCn As SqlClient.SqlConnection, ByVal parTrn As SqlClient.SqlTransaction, _
                                          ByVal parParameters() As SqlClient.SqlParameter, ByVal parTimeout As Integer) As DataTable
            Dim myCn As SqlClient.SqlConnection = If(parCn, NewConn(Nothing, Nothing))
            Dim myCm As New SqlClient.SqlCommand(parSql, myCn, parTrn)
            If parParameters IsNot Nothing Then myCm.Parameters.AddRange(parParameters)
            Try
                If myCn.State <> ConnectionState.Open Then myCn.Open()
                Return GetDbTable(myCm, Nothing, Nothing, parTimeout)
            Finally
                myCm.Dispose()
                If parCn Is Nothing Then CloseConn(myCn)
            End Try
        End Function
        'runs parCm on the connection and transaction it holds, or on parCn/parTrn when given; -1 keeps the default timeout
        Public Shared Function GetDbTable(ByVal parCm As SqlClient.SqlCommand, ByVal parCn As SqlClient.SqlConnection, ByVal parTrn As SqlClient.SqlTransaction, ByVal parTimeout As Integer) As DataTable
            Dim myDt As New DataTable
            Using myDa As New SqlClient.SqlDataAdapter(PrepareCommand(parCm, parCn, parTrn, parTimeout))
                myDa.Fill(myDt)
            End Using
            Return myDt
        End Function
        Public Shared Function GetDbVal(ByVal parCm As SqlClient.SqlCommand, ByVal parCn As SqlClient.SqlConnection, ByVal parTrn As SqlClient.SqlTransaction, ByVal parTimeout As Integer) As Object
            Return PrepareCommand(parCm, parCn, parTrn, parTimeout).ExecuteScalar()
        End Function
        Public Shared Sub CloseConn(ByVal parCn As SqlClient.SqlConnection)
            parCn.Close()
            parCn.Dispose()
        End Sub
        Private Shared Function PrepareCommand(ByVal parCm As SqlClient.SqlCommand, ByVal parCn As SqlClient.SqlConnection, ByVal parTrn As SqlClient.SqlTransaction, ByVal parTimeout As Integer) As SqlClient.SqlCommand
            If parCn IsNot Nothing Then parCm.Connection = parCn
            If parTrn IsNot Nothing Then parCm.Transaction = parTrn
            If parTimeout >= 0 Then parCm.CommandTimeout = parTimeout
            Return parCm
        End Function
    End Class

    Public Class WebMsgFun
        'alerts parMsg on the current page once it loads
        Public Shared Sub Show(ByVal parMsg As String)
            Dim myPage As System.Web.UI.Page = CType(System.Web.HttpContext.Current.Handler, System.Web.UI.Page)
            myPage.ClientScript.RegisterStartupScript(myPage.GetType(), "WebMsgFun", "alert(" & System.Web.HttpUtility.JavaScriptStringEncode(parMsg, True) & ");", True)
        End Sub
    End Class
End Namespace
