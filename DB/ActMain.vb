Imports DB.BaseSql.DAT

Namespace DB.ActMain.DAT
    ''' <summary>The accounting cases (actMain).</summary>
    Public Class ActApplyData
        ''' <summary>
        ''' Payee name, memo and sub memo of the case keyed by year, number and acmNo1. A key with
        ''' no case gives an empty table that still has these three columns.
        ''' </summary>
        Public Shared Function GetAddDefAcmMemo(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer) As DataTable
            ' No transaction is given, so GetTable leaves the command without a connection, and
            ' GetDBTable opens and closes one of its own.
            Return GetTable("SELECT acmPayName, acmMemo, acmSubMemo FROM actMain WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1",
                            Nothing, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1)
        End Function

        ''' <summary>The case's word number, mark date and money; narrowed to the comma list of kid numbers
        ''' when it is not Nothing.</summary>
        Public Shared Function GetSelectDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                           ByVal parKidNums As String) As DataTable
            ' Starts as the three key name/value pairs. AddParams reads the array two items at a
            ' time, so each addition must be a whole pair.
            Dim lstParams As New List(Of Object) From {"@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1}
            Dim strSQL As String = "SELECT acmWordNum, acmMarkDate, acmMoney FROM actMain WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1"
            ' Nothing skips the kid filter and returns every row of the case.
            If parKidNums IsNot Nothing Then
                Dim lstNames As New List(Of String)
                For Each strKidNum As String In parKidNums.Split(","c)
                    ' Names come from the count before the add. For "7, 9" the loop adds @kid0="7"
                    ' and @kid1="9", and the query gains " AND acmKidNum IN (@kid0,@kid1)".
                    lstNames.Add("@kid" & lstNames.Count)
                    ' Each number goes in as a trimmed string parameter, not as SQL text.
                    lstParams.AddRange({lstNames.Last, strKidNum.Trim})
                Next
                strSQL &= " AND acmKidNum IN (" & String.Join(",", lstNames) & ")"
            End If
            ' ToArray turns the pairs back into the ParamArray that GetTable expects.
            Return GetTable(strSQL, Nothing, lstParams.ToArray)
        End Function
    End Class
End Namespace

Namespace DB.Base.BIZ
    Public Class BaseFun
        ''' <summary>Month and day of the ROC mark date "yyy/MM/dd"; a mark date in a later year than the
        ''' working year counts as 12/31.</summary>
        Public Shared Sub GetAcmWorkDate(ByVal parYear As Integer, ByVal parMarkDate As String, ByRef parMonth As Integer, ByRef parDay As Integer)
            ' The date needs three slash parts. Val reads each part's leading digits, so "05"
            ' gives 5.
            Dim arParts() As String = parMarkDate.Split("/"c)
            ' The year is compared as a number. For "114/03/05", working year 113 gives 12/31, and
            ' working year 114 gives month 3, day 5.
            If Val(arParts(0)) > parYear Then
                parMonth = 12
                parDay = 31
            Else
                parMonth = Val(arParts(1))
                parDay = Val(arParts(2))
            End If
        End Sub
    End Class
End Namespace

Namespace DB.CDCTrl.DAT
    ''' <summary>The links of a payment round to travel absence numbers (relActTrlData).</summary>
    Public Class relActTrlDataFun
        ''' <summary>True links the round to each number of the comma list; False removes the round's links.</summary>
        Public Shared Sub UpdateRelActTrlData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                              ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, ByVal parAcpPayNoPrv As Integer,
                                              ByVal parTrlKidNums As String, ByVal parAddFlag As Boolean,
                                              ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            ' The six columns that pick one payment round. The removal and the per-number
            ' statements all share this text and the parameter array below.
            Const strRound As String = " WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1 AND acpPayYear=@acpPayYear AND acpPayNo=@acpPayNo AND acpPayNoPrv=@acpPayNoPrv"
            Dim objRound() As Object = {"@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1,
                                        "@acpPayYear", parAcpPayYear, "@acpPayNo", parAcpPayNo, "@acpPayNoPrv", parAcpPayNoPrv}
            ' One command serves every statement; Exec sets its text, connection and transaction
            ' and clears its parameters before each run.
            Using objCmd As SqlCommand = parCn.CreateCommand
                If Not parAddFlag Then
                    ' Removal ignores the number list and deletes every link of the round.
                    Exec(objCmd, parCn, parTrans, "DELETE FROM relActTrlData" & strRound, objRound)
                    Return
                End If
                ' & "" turns Nothing into "", and blanks are dropped: " 12, ,13" gives "12" and
                ' "13". An empty list adds nothing.
                For Each strNo As String In (parTrlKidNums & "").Split(","c).Select(Function(s) s.Trim).Where(Function(s) s <> "")
                    ' Concat builds a new array, so objRound keeps only the six round pairs for
                    ' the next number.
                    Dim objParams() As Object = objRound.Concat({"@trlAbsenceNo", strNo}).ToArray
                    ' Deleting before inserting leaves one link per number. "12,12", or a link
                    ' already stored, ends with a single row for 12.
                    Exec(objCmd, parCn, parTrans, "DELETE FROM relActTrlData" & strRound & " AND trlAbsenceNo=@trlAbsenceNo", objParams)
                    Exec(objCmd, parCn, parTrans, "INSERT INTO relActTrlData (acmYear,acmNo,acmNo1,acpPayYear,acpPayNo,acpPayNoPrv,trlAbsenceNo)" &
                         " VALUES (@acmYear,@acmNo,@acmNo1,@acpPayYear,@acpPayNo,@acpPayNoPrv,@trlAbsenceNo)", objParams)
                Next
            End Using
        End Sub
    End Class
End Namespace

Namespace DB.LSBAct.DAT
    ''' <summary>The outlay codes of each department and plan (codDepPlanOutlay, alias A).</summary>
    Public Class BaseCodeDT
        ''' <summary>parSelect is the select list; the plan pattern is matched against "version:plan code".
        ''' The other arguments are taken as the caller passes them.</summary>
        Public Shared Function GetDepPlanOutlayDT(ByVal parSelect As String, ByVal parCodeVer As Integer, ByVal parDepCode As String,
                                                  ByVal parBizCode As String, ByVal parPlanPattern As String, ByVal parOutlayCode As String,
                                                  ByVal parWhere As String, ByVal parSplitSymbol As String, ByVal parAllFlag As Boolean,
                                                  ByVal parLevel As Integer, ByVal parGroupBy As String, ByVal parOrderBy As String,
                                                  ByVal parEmptyFlag As Boolean) As DataTable
            ' parSelect is placed into the SQL as text and must name columns of alias A.
            ' LTRIM(STR()) writes the version without padding, so version 3 and plan "A01" compare
            ' as "3:A01", and the pattern "3:A%" matches it. A Nothing pattern becomes "", which
            ' matches no row.
            Return GetTable("SELECT " & parSelect & " FROM codDepPlanOutlay A WHERE A.codCodeVer=@codCodeVer AND A.codDepCode=@codDepCode" &
                            " AND LTRIM(STR(A.codCodeVer))+':'+A.codPlanCode LIKE @planPattern", Nothing,
                            "@codCodeVer", parCodeVer, "@codDepCode", parDepCode & "", "@planPattern", parPlanPattern & "")
        End Function
    End Class
End Namespace

Namespace DB.BasicData.DAT.DAL
    ''' <summary>The local audit (inspection) kinds (codLocalAuditName).</summary>
    Public Class CodLocalAuditName
        Public Shared Function GetSelectDTForDDL(ByVal parCode As Object, ByVal parName As Object, ByVal parWhere As Object, ByVal parOrderBy As Object) As DataTable
            ' Code and Name are the column names a drop-down binds to. Every kind is listed,
            ' ordered by code.
            Return GetTable("SELECT calCode AS Code, calName AS Name FROM codLocalAuditName ORDER BY calCode", Nothing)
        End Function
    End Class
End Namespace
