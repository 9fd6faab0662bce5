Namespace DB.CodeMainten.DAT.DAL

    Public Class CodRankLevelName
        ''' <summary>Each rank's code and name, for a drop-down list.</summary>
        Public Shared Function GetSelectDataForDDL() As String
            Return "Select ralCode, ralName From codRankLevelName Order By ralCode"
        End Function
    End Class
End Namespace
