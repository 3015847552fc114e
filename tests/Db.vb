Imports Microsoft.Data.Sqlite

''' <summary>The stand-in's SQLite file: the tests put their cases in and read the saved rows back.</summary>
Public Module Db
    Private Function Open() As SqliteConnection
        Dim objCn As New SqliteConnection("Data Source=" & Environment.GetEnvironmentVariable("DB_FILE") & ";Default Timeout=30")
        objCn.Open()
        Return objCn
    End Function

    ''' <summary>Inserts one row: the values come as pairs of column and value.</summary>
    Public Sub Insert(ByVal parTable As String, ByVal ParamArray parPairs() As Object)
        Dim lstColumns As New List(Of String)
        Using objCn = Open(), objCmd = objCn.CreateCommand
            For i As Integer = 0 To parPairs.Length - 1 Step 2
                lstColumns.Add(parPairs(i))
                objCmd.Parameters.AddWithValue("@" & parPairs(i), parPairs(i + 1))
            Next
            objCmd.CommandText = "INSERT OR REPLACE INTO " & parTable & " (" & String.Join(",", lstColumns) & ") VALUES (@" & String.Join(",@", lstColumns) & ")"
            objCmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>The rows of the query, the case number given as @acmNo.</summary>
    Public Function Rows(ByVal parSQL As String, ByVal parAcmNo As Integer) As List(Of Dictionary(Of String, Object))
        Dim lstRows As New List(Of Dictionary(Of String, Object))
        Using objCn = Open(), objCmd = objCn.CreateCommand
            objCmd.CommandText = parSQL
            objCmd.Parameters.AddWithValue("@acmNo", parAcmNo)
            Using objReader = objCmd.ExecuteReader
                While objReader.Read
                    lstRows.Add(Enumerable.Range(0, objReader.FieldCount).ToDictionary(Function(i) objReader.GetName(i), Function(i) objReader.GetValue(i)))
                End While
            End Using
        End Using
        Return lstRows
    End Function
End Module
