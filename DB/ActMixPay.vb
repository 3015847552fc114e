Imports DB.BaseSql.DAT

Namespace DB.ActMixPay.DAT.EnumFun
    ''' <summary>
    ''' The kind passed to GetReadyForPayDT as parSqlType.
    ''' </summary>
    Public Enum ReadyForPaySqlType
        GetByAcpPayNoPrv = 1
    End Enum

    ''' <summary>
    ''' The kind passed to GetAllPayDataDT as parType.
    ''' </summary>
    Public Enum ActMixPayType
        All_List = 0
    End Enum
End Namespace

Namespace DB.ActMixPay.DAT.DAL
    ''' <summary>The view of a case's payment round headers (actPay) and their return rows (actPay1).</summary>
    Public Class actPayMix
        ''' <summary>
        ''' 1=0 returns no rows but every column of actPayMix, which gives callers an empty table
        ''' with the view's schema. parTrans lets the read run inside an open transaction.
        ''' </summary>
        Public Shared Function GetEmptyDT(Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            Return GetTable("SELECT * FROM actPayMix WHERE 1=0", parTrans)
        End Function

        ''' <summary>The case's rows, narrowed by pay year and round where those are not 0. parSelect is the
        ''' whole select clause ("Select ..."), parWhere an extra condition.</summary>
        Public Shared Function GetSelectDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                           Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNoPrv As Integer = 0,
                                           Optional ByVal parSelect As String = Nothing, Optional ByVal parWhere As String = Nothing,
                                           Optional ByVal parOrderBy As String = Nothing) As DataTable
            ' An empty group clause keeps the query row by row.
            Return SelectCase(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv, parSelect, parWhere, "", parOrderBy)
        End Function

        ''' <summary>The same, grouped by round.</summary>
        Public Shared Function GetAcpPayNoByAcpPayNoPrv(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                                        Optional ByVal parAcpPayYear As Integer = 0, Optional ByVal parAcpPayNoPrv As Integer = 0,
                                                        Optional ByVal parSelect As String = Nothing, Optional ByVal parWhere As String = Nothing,
                                                        Optional ByVal parOrderBy As String = Nothing) As DataTable
            ' Rows whose round is NULL fall into group 0. With this GROUP BY, the select clause
            ' may hold only that expression and aggregates, as SQL Server requires.
            Return SelectCase(parAcmYear, parAcmNo, parAcmNo1, parAcpPayYear, parAcpPayNoPrv, parSelect, parWhere,
                              " GROUP BY IsNull(acpPayNoPrv,0)", parOrderBy)
        End Function

        Private Shared Function SelectCase(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                           ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer, ByVal parSelect As String,
                                           ByVal parWhere As String, ByVal parGroupBy As String, ByVal parOrderBy As String) As DataTable
            ' parSelect must bring its own SELECT keyword, as the host page's "SELECT Max(...)"
            ' does. A blank value means every column.
            Dim strSQL As String = If(String.IsNullOrWhiteSpace(parSelect), "SELECT *", parSelect) &
                " FROM actPayMix WHERE acmYear=@acmYear AND acmNo=@acmNo AND acmNo1=@acmNo1"
            ' 0 means no filter, so year 113 with round 0 returns the case's rows of 113 in every
            ' round. A stored year or round of 0 cannot be asked for.
            If parAcpPayYear <> 0 Then strSQL &= " AND acpPayYear=@acpPayYear"
            If parAcpPayNoPrv <> 0 Then strSQL &= " AND acpPayNoPrv=@acpPayNoPrv"
            ' The parentheses keep an OR inside parWhere from loosening the case key conditions.
            If Not String.IsNullOrWhiteSpace(parWhere) Then strSQL &= " AND (" & parWhere & ")"
            ' GROUP BY must follow the WHERE conditions and come before ORDER BY, so it is
            ' appended at this point.
            strSQL &= parGroupBy
            If Not String.IsNullOrWhiteSpace(parOrderBy) Then strSQL &= " ORDER BY " & parOrderBy
            ' All five pairs are always passed; the statement refers only to those its text names.
            Return GetTable(strSQL, Nothing, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1,
                            "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv)
        End Function
    End Class

    ''' <summary>A round's rows in one of the tables actPay, actPay1, actPayVisa and actPayVisa1.</summary>
    Public MustInherit Class RoundTable
        Inherits MyAutoUpdateDBData.AutoUpdateDBBase

        ''' <summary>
        ''' Deletes the round's rows by case year, case number, pay year and acpPayNoPrv. It runs
        ''' through the caller's command, connection and transaction, so the delete becomes part of
        ''' the caller's other work.
        ''' </summary>
        Protected Shared Sub DeleteRound(ByVal parTable As String, ByVal parAcmYear As Integer, ByVal parAcmNo As Integer,
                                         ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer,
                                         ByVal parCmd As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            ' The table name is joined into the SQL text; the four subclasses pass only their own
            ' table names.
            Exec(parCmd, parCn, parTrans, "DELETE FROM " & parTable &
                 " WHERE acmYear=@acmYear AND acmNo=@acmNo AND acpPayYear=@acpPayYear AND acpPayNoPrv=@acpPayNoPrv",
                 "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv)
        End Sub
    End Class

    Public Class actPay
        Inherits RoundTable

        Public Shared Sub DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer,
                                     ByVal parAcpPayNoPrv As Integer, ByVal parModifyDTime As String, ByVal parModifyUser As String,
                                     ByVal parCmd As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            ' Removes the round's header rows.
            DeleteRound("actPay", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parCmd, parCn, parTrans)
        End Sub
    End Class

    Public Class actPay1
        Inherits RoundTable

        Public Shared Sub DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer,
                                     ByVal parAcpPayNoPrv As Integer, ByVal parModifyDTime As String, ByVal parModifyUser As String,
                                     ByVal parCmd As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            ' Removes the round's return rows.
            DeleteRound("actPay1", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parCmd, parCn, parTrans)
        End Sub
    End Class

    Public Class ActPayVisa
        Inherits RoundTable

        Public Shared Sub DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer,
                                     ByVal parAcpPayNoPrv As Integer,
                                     ByVal parCmd As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            ' Removes the round's paid lines.
            DeleteRound("actPayVisa", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parCmd, parCn, parTrans)
        End Sub
    End Class

    Public Class ActPayVisa1
        Inherits RoundTable

        Public Shared Sub DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer,
                                     ByVal parAcpPayNoPrv As Integer,
                                     ByVal parCmd As SqlCommand, ByVal parCn As SqlConnection, ByVal parTrans As SqlTransaction)
            ' Removes the round's return lines.
            DeleteRound("actPayVisa1", parAcmYear, parAcmNo, parAcpPayYear, parAcpPayNoPrv, parCmd, parCn, parTrans)
        End Sub
    End Class

    ''' <summary>The payment lines: what can be paid and what a round pays.</summary>
    Public Class actPayVisaMix
        ''' <summary>
        ''' The seven columns that identify a visa line in actVisa. strLineKey adds pay year, pay
        ''' number and sub number to identify a line already paid in actPayVisa. KeyMatch turns
        ''' either list into join conditions.
        ''' </summary>
        Private Const strVisaKey As String = "acmYear,acmNo,acvNo,acmNo1,acvNo1,acmNo2,acvNo2"
        Private Const strLineKey As String = strVisaKey & ",acpPayYear,acpPayNo,acvSubNo"

        ''' <summary>The sum of amount and adjustment of the lines in parTable under the row alias: of every
        ''' round, or with parThisRound of this round only.</summary>
        Private Shared Function PaidSum(ByVal parTable As String, ByVal parAlias As String, ByVal parKey As String, ByVal parThisRound As Boolean) As String
            ' Builds a correlated subquery as text, not a value. The alias r is matched to the
            ' outer row on every key column; a NULL adjustment counts as 0, and no matching rows
            ' give 0. With parThisRound the subquery also reads the outer query's @acpPayNoPrv.
            Return "IsNull((SELECT Sum(r.acvMoney + IsNull(r.acvAdjustMoney,0)) FROM " & parTable & " r WHERE " &
                   KeyMatch("r", parAlias, parKey) & If(parThisRound, " AND r.acpPayNoPrv=@acpPayNoPrv", "") & "),0)"
        End Function

        ''' <summary>The case's visa lines that can be paid, and its earlier paid prepay lines (acpPayNo &gt; 0)
        ''' that take returns: VisaMoneyLeft is what no round has used yet, TotalPayThisTime what this round
        ''' pays (the control adds the two while a round is edited). A user name of "" means every user's cases.</summary>
        Public Shared Function GetReadyForPayDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer,
                                                ByVal parAcpPayYear As Integer, ByVal parAcpPayNoPrv As Integer,
                                                ByVal parSqlType As EnumFun.ReadyForPaySqlType, ByVal parUserName As String) As DataTable
            ' {0} is v or p, so both branches of the union give the same columns in the same
            ' order, as UNION ALL requires. The first four columns always come from actVisa v. The
            ' text ends with ", " so it runs on into the money columns.
            Const strNames As String = "v.acvPrePayFlag, v.acvPrePayMemo, v.acvBgtYear, v.acvBgtMonth, {0}.acvAccKind, {0}.AccKindName, " &
                "{0}.acvBgtSourceCode, {0}.orgName, {0}.acvBgtDepCode, {0}.acvBgtDepName, {0}.acvBizCode, {0}.BizName, " &
                "{0}.acvOutlayYear, {0}.acvPlanCode, {0}.PlanName, {0}.acvOutlayCode, {0}.OulName, {0}.inspect AS Inspect, a.calName AS InspectName, "
            ' Both branches reach actMain through v, the actVisa line. @userName='' turns the
            ' owner check off, and the caller passes parUserName & "", so Nothing acts the same
            ' way.
            Const strCase As String = " JOIN actMain m ON " & "m.acmYear=v.acmYear AND m.acmNo=v.acmNo AND m.acmNo1=v.acmNo1" &
                " LEFT JOIN codLocalAuditName a ON a.calCode={0}.inspect" &
                " WHERE {0}.acmYear=@acmYear AND {0}.acmNo=@acmNo AND {0}.acmNo1=@acmNo1 AND (@userName='' OR m.acmMarkUserNo=@userName)"
            ' The first branch gives each visa line with 0 for pay year, pay number and sub number
            ' and its own acmNo as acmNoPrv, so its columns match the paid lines. Example: a line
            ' of 1000, with round 1 paying 300 plus an adjustment of -50 and round 2 paying 200.
            ' Read for round 2, all rounds used 450, so VisaMoneyLeft is 550 and TotalPayThisTime
            ' is 200; together they give 750 while round 2 is edited.
            Dim strSQL As String = "SELECT * FROM (" &
                "SELECT v.acmYear, v.acmNo, v.acvNo, v.acmNo1, v.acvNo1, v.acmNo2, v.acvNo2, 0 AS acpPayYear, 0 AS acpPayNo, 0 AS acvSubNo, v.acmNo AS acmNoPrv, " &
                String.Format(strNames, "v") &
                "v.acvMoney - " & PaidSum("actPayVisa", "v", strVisaKey, False) & " AS VisaMoneyLeft, " &
                PaidSum("actPayVisa", "v", strVisaKey, True) & " AS TotalPayThisTime" &
                " FROM actVisa v" & String.Format(strCase, "v") &
                " UNION ALL " &
                "SELECT p.acmYear, p.acmNo, p.acvNo, p.acmNo1, p.acvNo1, p.acmNo2, p.acvNo2, p.acpPayYear, p.acpPayNo, p.acvSubNo, p.acmNoPrv, " &
                String.Format(strNames, "p") &
                "p.acvMoney - " & PaidSum("actPayVisa1", "p", strLineKey, False) & " AS VisaMoneyLeft, " &
                PaidSum("actPayVisa1", "p", strLineKey, True) & " AS TotalPayThisTime" &
                " FROM actPayVisa p JOIN actVisa v ON " & KeyMatch("p", "v", strVisaKey) & String.Format(strCase, "p") &
                " AND v.acvPrePayFlag='1' AND p.acpPayNo>0 AND p.acpPayNoPrv<>@acpPayNoPrv" &
                ") t WHERE VisaMoneyLeft>0 OR TotalPayThisTime<>0 ORDER BY acvNo, acpPayNo, acvSubNo"
            ' @acpPayNoPrv fills TotalPayThisTime in both branches. In the second branch it also
            ' drops this round's own paid lines, so only other rounds' prepay lines with
            ' acpPayNo>0 appear, each measured against its returns in actPayVisa1. The outer
            ' filter keeps lines with money left or touched by this round. The ordering puts each
            ' visa line (acpPayNo 0) before its paid lines.
            Return GetTable(strSQL, Nothing, "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1,
                            "@acpPayNoPrv", parAcpPayNoPrv, "@userName", parUserName & "")
        End Function

        ''' <summary>The round's lines: paid lines (actPayVisa) and return lines (actPayVisa1).</summary>
        Public Shared Function GetAllPayDataDT(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer,
                                               ByVal parAcpPayNoPrv As Integer, ByVal parAcmNo1 As Integer,
                                               ByVal parType As EnumFun.ActMixPayType) As DataTable
            ' Both tables need the same columns in the same order for p.* to line up under UNION
            ' ALL. The LEFT JOIN keeps lines whose inspect code has no kind, with InspectName left
            ' NULL.
            Const strPart As String = "SELECT p.*, a.calName AS InspectName FROM {0} p LEFT JOIN codLocalAuditName a ON a.calCode=p.inspect" &
                " WHERE p.acmYear=@acmYear AND p.acmNo=@acmNo AND p.acmNo1=@acmNo1 AND p.acpPayYear=@acpPayYear AND p.acpPayNoPrv=@acpPayNoPrv"
            ' UNION ALL stacks the paid lines and the return lines without removing duplicates.
            Return GetTable(String.Format(strPart, "actPayVisa") & " UNION ALL " & String.Format(strPart, "actPayVisa1"), Nothing,
                            "@acmYear", parAcmYear, "@acmNo", parAcmNo, "@acmNo1", parAcmNo1,
                            "@acpPayYear", parAcpPayYear, "@acpPayNoPrv", parAcpPayNoPrv)
        End Function
    End Class
End Namespace
