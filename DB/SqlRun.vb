Namespace DB.BaseSql.DAT
    ''' <summary>Runs the data layer's parameterized SQL.</summary>
    Friend Module SqlRun
        ''' <summary>Parameters come as pairs: name, value, name, value, ...</summary>
        Private Sub AddParams(ByVal parCmd As SqlCommand, ByVal parParams() As Object)
            parCmd.Parameters.Clear()
            For i As Integer = 0 To parParams.Length - 1 Step 2
                parCmd.Parameters.AddWithValue(CStr(parParams(i)), If(parParams(i + 1), DBNull.Value))
            Next
        End Sub

        ''' <summary>The query's rows, inside the transaction when one is given.</summary>
        Friend Function GetTable(ByVal parSQL As String, ByVal parTrans As SqlTransaction, ByVal ParamArray parParams() As Object) As DataTable
            Dim objCmd As New SqlCommand(parSQL)
            AddParams(objCmd, parParams)
            If parTrans IsNot Nothing Then
                objCmd.Connection = parTrans.Connection
                objCmd.Transaction = parTrans
            End If
            Return MyDBTools.DBSQLTool.GetDBTable(objCmd)
        End Function

        Friend Sub Exec(ByVal parCmd As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction,
                        ByVal parSQL As String, ByVal ParamArray parParams() As Object)
            parCmd.Connection = parCn
            parCmd.Transaction = parTrans
            parCmd.CommandText = parSQL
            AddParams(parCmd, parParams)
            parCmd.ExecuteNonQuery()
        End Sub

        ''' <summary>"a.c1=b.c1 AND a.c2=b.c2 ..." over the columns.</summary>
        Friend Function KeyMatch(ByVal parLeft As String, ByVal parRight As String, ByVal parColumns As String) As String
            Return String.Join(" AND ", parColumns.Split(","c).Select(Function(c) parLeft & "." & c & "=" & parRight & "." & c))
        End Function
    End Module

    Public Class DataSetHelper
        ''' <summary>The distinct combinations of the columns' values in the table.</summary>
        Public Function SelectDistinct(ByVal parTable As DataTable, ByVal ParamArray parColumns() As String) As DataTable
            Return New DataView(parTable).ToTable(True, parColumns)
        End Function
    End Class
End Namespace
