Namespace Global.MyDBTools

    ''' <summary>
    ''' Only nests ParameterCollection, a List of DbParameter that is passed along as one set.
    ''' </summary>
    Public Class DBBaseTool
        ''' <summary>The parameters of one command.</summary>
        Public Class ParameterCollection
            Inherits List(Of Common.DbParameter)
        End Class
    End Class

    Public Class DBSQLTool
        ''' <summary>
        ''' Sets the SQL type explicitly and stores ParValue without any conversion.
        ''' </summary>
        Public Shared Function GetSqlParameter(ByVal ParName As String, ByVal ParValue As Object, ByVal ParType As SqlDbType) As SqlParameter
            Dim par As New SqlParameter(ParName, ParType)
            par.Value = ParValue
            Return par
        End Function
    End Class
End Namespace
