Namespace Global.MyWebTools

    Public Class DDLTools
        ''' <summary>
        ''' Binds the table's first column as the value and its second as the text, after a first
        ''' entry of FirstText whose value is empty.
        ''' </summary>
        Public Shared Sub BindData(ByVal DDL As DropDownList, ByVal dt As DataTable, ByVal FirstText As String)
            With DDL
                .DataSource = dt
                .DataValueField = dt.Columns(0).ColumnName
                .DataTextField = dt.Columns(1).ColumnName
                .DataBind()
                .Items.Insert(0, New ListItem(FirstText, ""))
            End With
        End Sub
    End Class

    Public Class ObjCtrlTool
        ''' <summary>
        ''' The value of the control CtrlID in Container: "1" or "0" for a CheckBox, else its text.
        ''' </summary>
        Public Shared Function GetCtrlVal(ByVal Container As Control, ByVal CtrlID As String) As String
            Dim ctl As Control = Container.FindControl(CtrlID)
            If TypeOf ctl Is CheckBox Then Return If(CType(ctl, CheckBox).Checked, "1", "0")
            Return CType(ctl, ITextControl).Text
        End Function
    End Class
End Namespace
