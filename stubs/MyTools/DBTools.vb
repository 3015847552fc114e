' Stand-in for the maker's MyDBTools, ToolsFun and MyAutoUpdateDBData libraries: only the members the
' controls and the data layer call, written from their callers.
Imports System.Configuration

Namespace ToolsFun
    Public Class MsDbFun
        ''' <summary>A new, closed connection from web.config's connection string (named, else "ActDB").</summary>
        Public Shared Function NewConn(Optional ByVal parConnName As String = Nothing, Optional ByVal parDBName As String = Nothing) As SqlConnection
            Dim objBuilder As New SqlConnectionStringBuilder(ConfigurationManager.ConnectionStrings(If(parConnName, "ActDB")).ConnectionString)
            If parDBName IsNot Nothing Then objBuilder.InitialCatalog = parDBName
            Return New SqlConnection(objBuilder.ConnectionString)
        End Function
    End Class
End Namespace

Namespace MyDBTools
    Public Class DBSQLTool
        ''' <summary>With no transaction, opens a connection and a transaction and returns True (the caller
        ''' then commits and closes); else uses the transaction's connection and returns False.</summary>
        Public Shared Function CheckConnection(ByRef parCmd As SqlCommand, ByRef parTrans As SqlTransaction, ByRef parCn As SqlConnection) As Boolean
            Dim blnOpened As Boolean = parTrans Is Nothing
            If blnOpened Then
                parCn = ToolsFun.MsDbFun.NewConn()
                parCn.Open()
                parTrans = parCn.BeginTransaction()
            Else
                parCn = parTrans.Connection
            End If
            parCmd = parCn.CreateCommand()
            parCmd.Transaction = parTrans
            Return blnOpened
        End Function

        Public Shared Sub CloseCn(ByVal parCn As SqlConnection, ByVal parCmd As SqlCommand, ByVal parTrans As SqlTransaction)
            If parTrans IsNot Nothing Then parTrans.Dispose()
            If parCmd IsNot Nothing Then parCmd.Dispose()
            If parCn IsNot Nothing Then parCn.Close()
        End Sub

        ''' <summary>Runs the query on the command's connection, or on a new one when it has none.</summary>
        Public Shared Function GetDBTable(ByVal parCmd As SqlCommand) As DataTable
            Dim blnOwn As Boolean = parCmd.Connection Is Nothing
            If blnOwn Then parCmd.Connection = ToolsFun.MsDbFun.NewConn()
            Try
                Dim objDT As New DataTable
                Using objAdapter As New SqlDataAdapter(parCmd)
                    objAdapter.Fill(objDT)
                End Using
                Return objDT
            Finally
                If blnOwn Then parCmd.Connection.Dispose()
            End Try
        End Function

        Public Shared Function GetDBExec(ByVal parCmd As SqlCommand) As Integer
            Dim blnOwn As Boolean = parCmd.Connection Is Nothing
            If blnOwn Then
                parCmd.Connection = ToolsFun.MsDbFun.NewConn()
                parCmd.Connection.Open()
            End If
            Try
                Return parCmd.ExecuteNonQuery()
            Finally
                If blnOwn Then parCmd.Connection.Dispose()
            End Try
        End Function
    End Class
End Namespace

Namespace MyAutoUpdateDBData
    Public Class EnumClass
        Public Enum SqlDMLType
            Add = 1
            Insert = Add
        End Enum
    End Class

    ''' <summary>The base of the data layer's table classes.</summary>
    Public Class AutoUpdateDBBase
        ''' <summary>Inserts every row of the table into the database table named by its TableName, with
        ''' the columns both have, as parameters, through the command, connection and transaction given.</summary>
        Public Shared Sub AutoUpdateDataToDBSrv(ByVal parDT As DataTable, ByVal parType As EnumClass.SqlDMLType,
                                                ByVal parCmd As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            parCmd.Connection = parCn
            parCmd.Transaction = parTrans
            parCmd.Parameters.Clear()
            parCmd.CommandText = "SELECT * FROM " & parDT.TableName & " WHERE 1=0"
            Dim lstColumns As New List(Of String)
            Using objReader As SqlDataReader = parCmd.ExecuteReader()
                For i As Integer = 0 To objReader.FieldCount - 1
                    If parDT.Columns.Contains(objReader.GetName(i)) Then lstColumns.Add(objReader.GetName(i))
                Next
            End Using
            parCmd.CommandText = "INSERT INTO " & parDT.TableName & " (" & String.Join(",", lstColumns) &
                                 ") VALUES (@" & String.Join(",@", lstColumns) & ")"
            For Each objRow As DataRow In parDT.Rows
                parCmd.Parameters.Clear()
                For Each strColumn As String In lstColumns
                    parCmd.Parameters.AddWithValue("@" & strColumn, objRow(strColumn))
                Next
                parCmd.ExecuteNonQuery()
            Next
        End Sub
    End Class
End Namespace
