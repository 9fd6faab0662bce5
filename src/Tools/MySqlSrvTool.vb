Namespace Global.MySqlSrvTool

    ''' <summary>
    ''' Queries on SQL Server, through the connection string DBConnStr of Web.config.
    ''' </summary>
    Public Class MSSQLDML

        Public Shared Function GetQueryData(ByVal SqlTxt As String, Optional ByVal Params As MyDBTools.DBBaseTool.ParameterCollection = Nothing) As DataTable
            Dim dt As New DataTable
            Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("DBConnStr").ConnectionString), da As New SqlDataAdapter(SqlTxt, conn)
                If Params IsNot Nothing Then da.SelectCommand.Parameters.AddRange(Params.ToArray)
                da.Fill(dt)
            End Using
            Return dt
        End Function

        ''' <summary>
        ''' Turns the rows of SqlTxt into one row per distinct row of RowSelectTxt (a select list over
        ''' SqlTxt's columns), followed by one column per value of ColNameField, each holding that
        ''' row's ValueField, DBNull where it has none. WhereTxt is the filter that SqlTxt holds: the
        ''' value columns are taken from SqlTxt without it, so that each kind keeps its column whatever
        ''' the filter. Params are bound to SqlTxt.
        ''' </summary>
        Public Shared Function GetRowDataToColNameDTBySQLQuery(ByVal SqlTxt As String, ByVal ColNameField As String, ByVal ValueField As String, ByVal RowSelectTxt As String, ByVal WhereTxt As String, Optional ByVal OrderByTxt As String = "", Optional ByVal Params As MyDBTools.DBBaseTool.ParameterCollection = Nothing) As DataTable
            Dim src As DataTable = GetQueryData(RowSelectTxt & ", " & ColNameField & ", " & ValueField & " From (" & SqlTxt & ") T " & OrderByTxt, Params)
            Dim keyCount As Integer = src.Columns.Count - 2
            Dim dt As DataTable = src.Clone
            dt.Columns.RemoveAt(keyCount + 1)
            dt.Columns.RemoveAt(keyCount)
            Dim colSql As String = SqlTxt
            If WhereTxt <> Nothing Then colSql = SqlTxt.Replace(WhereTxt, "")
            For Each kind As DataRow In GetQueryData("Select Distinct " & ColNameField & " From (" & colSql & ") T").Rows
                dt.Columns.Add(kind(0).ToString, src.Columns(keyCount + 1).DataType)
            Next
            Dim rows As New Dictionary(Of String, DataRow)
            For Each r As DataRow In src.Rows
                Dim keys As Object() = r.ItemArray.Take(keyCount).ToArray
                Dim key As String = String.Join(vbTab, keys)
                If Not rows.ContainsKey(key) Then rows(key) = dt.Rows.Add(keys)
                rows(key)(r(keyCount).ToString) = r(keyCount + 1)
            Next
            Return dt
        End Function
    End Class
End Namespace
