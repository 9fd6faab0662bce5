' Shows travel expense amounts per rank level in a grid and returns the chosen row's figures to
' the window that opened this page. On first load, the rank drop-down is filled and its change
' handler is run once by hand, so the grid is bound before the user picks anything. Each later
' change rebuilds the query through GetCodTrlExpressSql, with an optional rank filter. BtnOK_Click
' reads the selected row and ends the response with a script that sets returnValue and closes the
' window.
Imports MyWebTools
Imports MySqlSrvTool

Public Class FrmDailyFee
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Me.IsPostBack = False Then
            Dim SqlTxt As String
            Dim dt As DataTable
            SqlTxt = DB.CodeMainten.DAT.DAL.CodRankLevelName.GetSelectDataForDDL
            dt = MySqlSrvTool.MSSQLDML.GetQueryData(SqlTxt)
            MyWebTools.DDLTools.BindData(DDLRankLevel, dt, "......")


            ' The handler ignores sender and e, so passing Nothing reuses its logic to bind the
            ' grid for the initial drop-down value.
            DDLRankLevel_SelectedIndexChanged(Nothing, Nothing)
        End If
    End Sub
    Protected Sub DDLRankLevel_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DDLRankLevel.SelectedIndexChanged
        Dim sqlTxt As String, dt As DataTable
        Dim SelWhere As String
        Dim Param As New MyDBTools.DBBaseTool.ParameterCollection
        ' In VB, comparing a string with Nothing compares it with "", so an empty selection also
        ' leaves SelWhere as Nothing and adds no filter or parameter.
        If DDLRankLevel.SelectedValue <> Nothing Then
            SelWhere = " And E.ralCode=@parRalCode"
            Param.Add(MyDBTools.DBSQLTool.GetSqlParameter("@parRalCode", DDLRankLevel.SelectedValue, SqlDbType.VarChar))
        End If
        ' The same SelWhere fragment is also passed to the library call below, and Param supplies
        ' the @parRalCode value that the fragment references.
        sqlTxt = GetCodTrlExpressSql(SelWhere)
        dt = MySqlSrvTool.MSSQLDML.GetRowDataToColNameDTBySQLQuery(sqlTxt, "treKindName", "treMoney", " Select ralCode As [職級代碼], ralName As [職級名稱] ", SelWhere, , Param)


        With GridView1
            .DataSource = dt
            .DataBind()
        End With
    End Sub
    Private Function GetCodTrlExpressSql(ByVal parWhereTxt As String) As String
        Dim strSQL As New System.Text.StringBuilder
        With strSQL
            .Append(vbCrLf)
            .Append("       SELECT " & vbCrLf)
            .Append("		        R.ralName, E.ralCode, K.treKindName, E.treMoney" & vbCrLf)
            .Append("	        FROM codTrlExpenses E" & vbCrLf)
            .Append("	        LEFT JOIN codTrlExpensesKindName K ON E.treKindCode= K.treKindCode" & vbCrLf)
            .Append("	        LEFT JOIN codRankLevelName R ON R.ralCode=E.ralCode" & vbCrLf)
            ' The 1=1 lets an optional condition that starts with And be appended without checking
            ' whether a WHERE clause exists. The LEFT JOINs keep expense rows whose kind or rank
            ' has no name row.
            .Append("	        Where 1=1 " & vbCrLf)
            If parWhereTxt <> Nothing Then .Append("        " & parWhereTxt & vbCrLf)
        End With
        Return strSQL.ToString
    End Function
    Private Function getSqltxt() As String
        Dim strSQL As New System.Text.StringBuilder
        With strSQL
            .Append(vbCrLf)
            .Append("SELECT " & vbCrLf)
            .Append("       ralCode, ralName, SUM([膳雜費]) AS [膳雜費], Sum([住宿費]) As  [住宿費]" & vbCrLf)
            .Append("   FROM ( " & vbCrLf)
            .Append("       SELECT " & vbCrLf)
            .Append("		        R.ralName, E.ralCode" & vbCrLf)
            .Append("		        --, (CASE WHEN ISNULL( E.treKindCode,'')='1' THEN SUM(E.treMoney) ELSE 0 End ) As  [膳雜費]" & vbCrLf)
            .Append("		        --, (CASE WHEN ISNULL( E.treKindCode,'')='2' THEN SUM(E.treMoney) ELSE 0 End ) As  [住宿費]" & vbCrLf)
            ' Each row puts its treMoney in the column for kind code '1' or '2' and 0 in the
            ' other, and ISNULL sends a null code to ELSE 0. The outer SUM per rank then totals
            ' them: rows (1, 300), (2, 500) and (1, 100) give 400 and 500.
            .Append("		        , (CASE WHEN ISNULL( E.treKindCode,'')='1' THEN E.treMoney ELSE 0 End ) As  [膳雜費]" & vbCrLf)

            .Append("               , (CASE WHEN ISNULL( E.treKindCode,'')='2' THEN E.treMoney ELSE 0 End ) As  [住宿費]" & vbCrLf)
            .Append("	        FROM codTrlExpenses E" & vbCrLf)
            .Append("	        LEFT JOIN codTrlExpensesKindName K ON E.treKindCode= K.treKindCode" & vbCrLf)
            .Append("	        LEFT JOIN codRankLevelName R ON R.ralCode=E.ralCode" & vbCrLf)
            .Append(") DS" & vbCrLf)
            .Append("GROUP BY ralCode, ralName" & vbCrLf)
        End With
        Return strSQL.ToString
    End Function

    Protected Sub BtnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        Dim reVal As String
        For Each row As GridViewRow In GridView1.Rows
            ' Only rows whose select control reports "1" are returned. The value is read through
            ' the library helper by control ID inside the row.
            If MyWebTools.ObjCtrlTool.GetCtrlVal(row, "ctl_Select") = "1" Then
                ' Commas are stripped before Val, so a formatted "1,200" reads as 1200, and an
                ' empty label gives 0. A row with stay "1,200" and an empty misc label yields
                ' "1200|0".
                reVal = Val(Replace(MyWebTools.ObjCtrlTool.GetCtrlVal(row, "LBStay") & "", ",", ""))
                reVal = reVal & "|" & Val(Replace(MyWebTools.ObjCtrlTool.GetCtrlVal(row, "LBMisce") & "", ",", ""))
                Dim js As String = "<script  language=" & ControlChars.Quote & "javascript" & ControlChars.Quote & ">returnValue = '" & reVal & "';window.close();</script>"
                Response.Write(js)
                ' Response.End stops the page here, so only the first selected row's values are
                ' sent back.
                Response.End()
                Exit For
            End If
        Next
    End Sub
End Class
