Imports AWSysBase
Imports AWFMSMainBase

Partial Public Class FunJournaling
    Inherits SvcHBill

    ''' <summary>
    ''' Builds the same 27-column table as GetprofitCenter from the same pair of queries and the
    ''' same merge. It differs in two ways: AirSeaType and ImExType 6 fall to the ELSE labels, and
    ''' both queries carry an extra condition on OPSessionNo '025' and Costcenter '044'.
    ''' </summary>
    Public Function GetprofitCenterNew(ByVal strsql As String) As DataTable

        ' The padding keeps the fixed-width Substring calls in range. With " And B=2 And
        ' SvcAccount.Costcenter = '007'" (42 characters), the remainder starts at index 43, which
        ' exists only after padding.
        strsql = strsql + "    "
        Dim costcenter As String = ""
        ' A match at index 0 counts as absent, so the clause is split out only when another
        ' condition precedes it; the search is case-sensitive.
        Dim id As Integer = strsql.IndexOf(" And SvcAccount.Costcenter")
        Dim strshaixuan As String = ""
        Dim costcenters As String = ""
        If id > 0 Then
            ' strshaixuan keeps the text before the marker and feeds only the fee query.
            strshaixuan = strsql.Substring(0, id)
            ' Skips the 26-character marker and the three characters expected to be " = "; index 8
            ' becomes 37.
            id = id + 29
            ' Takes exactly five characters, for example '007' with its quotes.
            costcenter = strsql.Substring(id, 5)
            ' Skips one separator character and appends the rest; in the example that leaves " And
            ' B=2   ".
            strshaixuan = strshaixuan & strsql.Substring(id + 6, strsql.Length - (id + 6))
            ' costcenters keeps the bare value for the name lookup at the end; empty means no
            ' lookup.
            costcenters = costcenter
            ' The fee query will accept either the account's cost center or the fee object's
            ' profit center equal to the value.
            costcenter = " and ( svcaccount.Costcenter = " & costcenter & " or CUSTOMEROBJECT.profitCenterNo = " & costcenter & ") "
        Else
            ' No marker, so both queries receive the same filter and costcenter stays empty.
            strshaixuan = strsql
        End If

        Dim da As New DataTable

        ' Account query over rows with InnerFeeType <> 2. Bill, master code, cost center, sales
        ' person and lock date are grouping keys, so an MAs can repeat. Its 27 columns fix the
        ' positions read below. a6 to a11 are raw credit/debit totals for CurrencyType 3, 1 and 0.
        ' a12 and a13 apply ExchangeRate, or 1 when it is not positive. a14 is their unrounded
        ' difference, rounded once. The full caller filter is appended, and the '025'/'044' clause
        ' admits every row whose Costcenter is not null, '044' rows included.
        Dim sqlAcount As String = "SELECT DISTINCT(SVCHBILL.MASTERCODE) MAs,1," &
                             " (case when SVCHBILL.AIRSEATYPE=0 then '海运' when  SVCHBILL.AIRSEATYPE=3 then '跨流程' else '空运' end ) a1," &
                             " (case when SVCHBILL.IMEXTYPE=0 then '出口' when  SVCHBILL.IMEXTYPE=3 then '单项报关' when  SVCHBILL.IMEXTYPE=4 then '单项仓储' when  SVCHBILL.IMEXTYPE=5 then '单项内贸' else'进口' end)a2," &
                             " isnull(CUSTOMEROBJECT.OBJECTNAMEC,'')a3,isnull(OPSESSIONNO.SECTIONNAMEC,'')a4,isnull(OPDEPNO.DEPARTMENTNAMEC,'')a5," &
                             " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE<>2 AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a6," &
                             " sum(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a7," &
                             " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1  AND INNERFEETYPE<>2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a8," &
                             " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1 AND SVCACCOUNT.CREDITDEBITTYPE =0 AND INNERFEETYPE<>2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a9," &
                             " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0  AND INNERFEETYPE<>2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a10," &
                             " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0 AND INNERFEETYPE<>2 AND SVCACCOUNT.CREDITDEBITTYPE =0  AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a11," &
                             " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a12," &
                             " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a13," &
                             " Convert(decimal(18,2),(SUM(ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))-SUM(ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))) a14," &
                             " Sum(Convert(decimal(18,0),SVCHBILL.PREQTY))a15,Sum(Convert(decimal(18,2),SVCHBILL.PREWT))a16,Sum(Convert(decimal(18,3),SVCHBILL.PREVOL))a17,sum(Convert(decimal(18,2),SVCHBILL.PREFEEWEIGHTCOUNT)) a18,DBO.FUN_FMSGETEQUALTOCOUNT(SVCHBILL.HBILLID)a19," &
                             " ( case  when SvcHBill.MAKINGDATE >'1900-01-01 00:00:00.000' then CONVERT(varchar(100),SvcHBill.MAKINGDATE,120) else '' end)a20," &
                             " (CASE WHEN SVCHBILL.IMEXTYPE =0 THEN (case when SVCHBILL.ETDDATE ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETDDATE,120) end) ELSE (case when SVCHBILL.ETADate ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETADate,120) end) END ) a212,ltrim(SvcOrderBill.AirCarrierCode)+LTRIM(SvcOrderBill.DRCode) a22,Costcenter.ProfitCenterNameC,isnull(HBLSalesNo.EmployeeNameC,'') namec,ISNULL(CONVERT(varchar(10),SvcAccount.LockFeeDate,120),'1900-01-01') " &
                             " FROM SVCACCOUNT LEFT JOIN SVCHBILL  ON SVCACCOUNT.HBILLID =SVCHBILL.HBILLID LEFT JOIN SVCORDERCUSTOMER ON SVCHBILL.ORDERCUSTOMERID =SVCORDERCUSTOMER.ORDERCUSTOMERID " &
                             "      LEFT JOIN MTOBJECT AS CUSTOMEROBJECT ON SVCORDERCUSTOMER.CUSTOMERNO = CUSTOMEROBJECT.OBJECTNO " &
                             "    LEFT JOIN MTSECTION AS OPSESSIONNO ON SVCHBILL.OPSESSIONNO = OPSESSIONNO.SECTIONNO  " &
                             "    LEFT JOIN MTSECTION AS SECTIONNO ON SVCHBILL.SECTIONNO = SECTIONNO.SECTIONNO  LEFT JOIN MTDEPARTMENT AS OPDEPNO ON SVCHBILL.OPDEPNO = OPDEPNO.DEPARTMENTNO  " &
                             "    LEFT JOIN SVCORDERSEA ON SVCHBILL.ORDERSEAID =SVCORDERSEA.ORDERSEAID  left join MTProfitCenter as Costcenter ON SvcAccount.Costcenter=Costcenter.ProfitCenterNo " &
                             "     left join svcorderbill on svchbill.orderbillID=svcorderbill.orderbillID LEFT join  OMSLSOrder on SvcHBill.OMSLSOrderID=OMSLSOrder.OMSLSOrderID left join MTEmployee as HBLSalesNo on SvcHBill.HBLSalesNo=HBLSalesNo.EmployeeNo" &
                             "    WHERE SVCHBILL.HBILLID > 0 And SVCHBILL.DELETEFLAG <> 1 And SvcAccount.InnerFeeType <> 2 And SvcAccount.AccountType <> 4 and ProfitCenterNameC is not null and OBJECTNAMEC is not null  " & strsql &
                             " and ((svchbill.OPSessionNo='025' or svcaccount.Costcenter<>'044') or svcaccount.Costcenter='044')  " &
                             "     GROUP BY SVCHBILL.MasterCode,SVCHBILL.AirSeaType,SVCHBILL.ImExType,CUSTOMEROBJECT.OBJECTNAMEC,OPSESSIONNO.SECTIONNAMEC,OPDEPNO.DEPARTMENTNAMEC,SVCHBILL.HBillID,SVCHBILL.MakingDate,SVCHBILL.ETDDate,SVCHBILL.ETADate,svcorderbill.AirCarrierCode,svcorderbill.DRCode,OMSLSOrder.CustomerCode,SVCHBILL.BLCode,OMSLSOrder.POSONo,CONVERT(varchar(10),SvcAccount.LockFeeDate,120),Costcenter.ProfitCenterNameC,HBLSalesNo.EmployeeNameC "

        ' Inner-fee query: InnerFeeType = 2 credit rows only, so b8, b10, b12 and b14 are 0 and
        ' b15 equals b13. b3, the profit center of the fee object joined through FeeObjectNo,
        ' comes before b4, the bill's customer. This shifts each amount one place right of its a
        ' counterpart, and the 29 columns end with bn = 0. Rows with Costcenter '044' are dropped
        ' unless OPSessionNo is '025'; a null Costcenter passes only with '025'.
        Dim sqlFee As String = "SELECT DISTINCT(SVCHBILL.MASTERCODE) MAs,1,(case when SVCHBILL.AIRSEATYPE=0 then '海运' when  SVCHBILL.AIRSEATYPE=3 then '跨流程' else '空运' end ) b1,(case when SVCHBILL.IMEXTYPE=0 then '出口' when  SVCHBILL.IMEXTYPE=3 then '单项报关' when  SVCHBILL.IMEXTYPE=4 then '单项仓储' when  SVCHBILL.IMEXTYPE=5 then '单项内贸' else'进口' end) b2,isnull(mtcenter.ProfitCenterNameC,'') b3,isnull(CUSTOMEROBJECTs.OBJECTNAMEC,'') b4,isnull(OPSESSIONNO.SECTIONNAMEC,'') b5,isnull(OPDEPNO.DEPARTMENTNAMEC,'') b6," &
                               " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE = 2 AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b7," &
                               "sum(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b8," &
                               "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1  AND INNERFEETYPE = 2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b9," &
                               "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1 AND SVCACCOUNT.CREDITDEBITTYPE =0 AND INNERFEETYPE = 2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b10," &
                               "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0  AND INNERFEETYPE = 2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b11," &
                               "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0 AND INNERFEETYPE = 2 AND SVCACCOUNT.CREDITDEBITTYPE =0  AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b12," &
                               "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b13," &
                               "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b14," &
                               "Convert(decimal(18,2),(SUM(ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND " &
                               "ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))-SUM(ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))) b15," &
                               "Sum(Convert(decimal(18,0),SVCHBILL.PREQTY)) b16,Sum(Convert(decimal(18,2),SVCHBILL.PREWT)) b17,Sum(Convert(decimal(18,3),SVCHBILL.PREVOL)) b18,sum(Convert(decimal(18,2),SVCHBILL.PREFEEWEIGHTCOUNT)) b19,DBO.FUN_FMSGETEQUALTOCOUNT(SVCHBILL.HBILLID) b20," &
                               "( case  when SvcHBill.MAKINGDATE >'1900-01-01 00:00:00.000' then CONVERT(varchar(100),SvcHBill.MAKINGDATE,120) else '' end) b21,(CASE WHEN SVCHBILL.IMEXTYPE =0 THEN (case when SVCHBILL.ETDDATE ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETDDATE,120) end) ELSE (case when SVCHBILL.ETADate ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETADate,120) end) END ) b22,ltrim(SvcOrderBill.AirCarrierCode)+LTRIM(SvcOrderBill.DRCode) b23,Costcenter.ProfitCenterNameC,isnull(HBLSalesNo.EmployeeNameC,'') namec,ISNULL(CONVERT(varchar(10),SvcAccount.LockFeeDate,120),'1900-01-01')" &
                               ",0 bn FROM SVCACCOUNT LEFT JOIN SVCHBILL  ON SVCACCOUNT.HBILLID =SVCHBILL.HBILLID LEFT JOIN SVCORDERCUSTOMER ON SVCHBILL.ORDERCUSTOMERID =SVCORDERCUSTOMER.ORDERCUSTOMERID " &
                               "    LEFT JOIN MTOBJECT AS CUSTOMEROBJECT ON SvcAccount.FeeObjectNo = CUSTOMEROBJECT.OBJECTNO" &
                               "    LEFT JOIN MTOBJECT AS CUSTOMEROBJECTs ON SVCORDERCUSTOMER.CustomerNo = CUSTOMEROBJECTs.OBJECTNO" &
                               "     LEFT JOIN MTSECTION AS OPSESSIONNO ON SVCHBILL.OPSESSIONNO = OPSESSIONNO.SECTIONNO  " &
                               "     LEFT JOIN MTProfitCenter AS mtcenter ON CUSTOMEROBJECT.profitCenterNo = mtcenter.ProfitCenterNo  " &
                               "     LEFT JOIN MTSECTION AS SECTIONNO ON SVCHBILL.SECTIONNO = SECTIONNO.SECTIONNO  LEFT JOIN MTDEPARTMENT AS OPDEPNO ON SVCHBILL.OPDEPNO = OPDEPNO.DEPARTMENTNO  " &
                               "     LEFT JOIN SVCORDERSEA ON SVCHBILL.ORDERSEAID =SVCORDERSEA.ORDERSEAID  left join MTProfitCenter as Costcenter ON SvcAccount.Costcenter=Costcenter.ProfitCenterNo" &
                               "    left join svcorderbill on svchbill.orderbillID=svcorderbill.orderbillID LEFT join  OMSLSOrder on SvcHBill.OMSLSOrderID=OMSLSOrder.OMSLSOrderID   left join MTEmployee as HBLSalesNo on SvcHBill.HBLSalesNo=HBLSalesNo.EmployeeNo" &
                               "    WHERE SVCHBILL.HBILLID > 0 And SVCHBILL.DELETEFLAG <> 1 And SVCACCOUNT.INNERFEETYPE = 2 And SVCACCOUNT.ACCOUNTTYPE <> 4 And SvcAccount.CreditDebitType = 1  and mtcenter.ProfitCenterNameC is not null and CUSTOMEROBJECTs.OBJECTNAMEC is not null  " & strshaixuan & costcenter &
                               " and (svchbill.OPSessionNo='025' or svcaccount.Costcenter<>'044')  " &
                               "     GROUP BY Costcenter.ProfitCenterNameC,SVCHBILL.MasterCode,SVCHBILL.AirSeaType,SVCHBILL.ImExType,CUSTOMEROBJECTs.OBJECTNAMEC,mtcenter.ProfitCenterNameC,OPSESSIONNO.SECTIONNAMEC,OPDEPNO.DEPARTMENTNAMEC,SVCHBILL.HBillID,SVCHBILL.MakingDate,SVCHBILL.ETDDate,SVCHBILL.ETADate,svcorderbill.AirCarrierCode,svcorderbill.DRCode,OMSLSOrder.CustomerCode,SVCHBILL.BLCode,OMSLSOrder.POSONo,CONVERT(varchar(10),SvcAccount.LockFeeDate,120),HBLSalesNo.EmployeeNameC "

        ' The fee result is read first; its bn cells are changed in memory as rows are consumed.
        Dim sa As DataTable = G_objService.DB_ExecSelectSQLTable(sqlFee, False)
        da = G_objService.DB_ExecSelectSQLTable(sqlAcount, False)
        Dim stk As New DataTable
        ' stk copies only the account result's columns, so every added row follows that layout by
        ' position.
        stk = da.Clone


        For i As Integer = 0 To da.Rows.Count - 1

            ' Compares master codes as text and skips fee rows already consumed (bn = 0).
            Dim dataQueryBoss = From dr In sa Where ($"{dr.Field(Of String)("MAs")}" = "" & da.Rows(i)(0) & "") AndAlso dr("bn") = 0
            Dim records As EnumerableRowCollection(Of DataRow)
            ' records wraps the same deferred query, so each Count and First call runs it again;
            ' the bn mark therefore waits until all amounts are read.
            records = (From obj In dataQueryBoss Select obj)

            ' Only whether pd is above zero matters.
            Dim pd As Integer = records.Count

            If pd > 0 Then '查找有这个。进行数据切换 ,查找第一条
                Dim FNow As DataRow
                Dim drFirst As DataRow

                ' FNow is the first unused fee row in sa order; when two account rows share an MAs
                ' and only one fee row exists, only the first account row is reduced.
                FNow = records.First()
                drFirst = stk.NewRow
                drFirst(0) = da.Rows(i)(0).ToString
                drFirst(1) = da.Rows(i)(1).ToString
                drFirst(2) = da.Rows(i)(2).ToString
                drFirst(3) = da.Rows(i)(3).ToString
                drFirst(4) = da.Rows(i)(4).ToString
                drFirst(5) = da.Rows(i)(5).ToString
                drFirst(6) = da.Rows(i)(6).ToString
                ' Columns 7 to 15 become a6 to a14 minus b7 to b15; a8 = 300 and b9 = 75 gives
                ' 225. Val turns empty or non-numeric text into 0.
                drFirst(7) = Val(da.Rows(i)(7).ToString) - Val(records.First()("b7"))
                drFirst(8) = Val(da.Rows(i)(8).ToString) - Val(records.First()("b8"))
                drFirst(9) = Val(da.Rows(i)(9).ToString) - Val(records.First()("b9"))
                drFirst(10) = Val(da.Rows(i)(10).ToString) - Val(records.First()("b10"))
                drFirst(11) = Val(da.Rows(i)(11).ToString) - Val(records.First()("b11"))
                drFirst(12) = Val(da.Rows(i)(12).ToString) - Val(records.First()("b12"))
                drFirst(13) = Val(da.Rows(i)(13).ToString) - Val(records.First()("b13"))
                drFirst(14) = Val(da.Rows(i)(14).ToString) - Val(records.First()("b14"))
                ' CDbl is used here instead of Val; a14 is never null, because both sums wrap
                ' ISNULL over a non-empty group, so the text always converts.
                drFirst(15) = CDbl(da.Rows(i)(15).ToString) - Val(records.First()("b15"))
                drFirst(16) = da.Rows(i)(16).ToString
                drFirst(17) = da.Rows(i)(17).ToString
                drFirst(18) = da.Rows(i)(18).ToString
                drFirst(19) = da.Rows(i)(19).ToString
                drFirst(20) = da.Rows(i)(20).ToString
                drFirst(21) = da.Rows(i)(21).ToString
                drFirst(22) = da.Rows(i)(22).ToString
                drFirst(23) = da.Rows(i)(23).ToString
                drFirst(24) = da.Rows(i)(24).ToString
                drFirst(25) = da.Rows(i)(25).ToString
                drFirst(26) = da.Rows(i)(26).ToString

                stk.Rows.Add(drFirst)
                ' Marks the fee row consumed so the second loop adds only its positive row.
                FNow("bn") = 1
            Else '没有查找到的数据 
                Dim drFirstNo As DataRow
                drFirstNo = stk.NewRow
                ' No unused fee row matched, so the account row is copied unchanged as text.
                drFirstNo(0) = da.Rows(i)(0).ToString
                drFirstNo(1) = da.Rows(i)(1).ToString
                drFirstNo(2) = da.Rows(i)(2).ToString
                drFirstNo(3) = da.Rows(i)(3).ToString
                drFirstNo(4) = da.Rows(i)(4).ToString
                drFirstNo(5) = da.Rows(i)(5).ToString
                drFirstNo(6) = da.Rows(i)(6).ToString
                drFirstNo(7) = da.Rows(i)(7).ToString
                drFirstNo(8) = da.Rows(i)(8).ToString
                drFirstNo(9) = da.Rows(i)(9).ToString
                drFirstNo(10) = da.Rows(i)(10).ToString
                drFirstNo(11) = da.Rows(i)(11).ToString
                drFirstNo(12) = da.Rows(i)(12).ToString
                drFirstNo(13) = da.Rows(i)(13).ToString
                drFirstNo(14) = da.Rows(i)(14).ToString
                drFirstNo(15) = da.Rows(i)(15).ToString
                drFirstNo(16) = da.Rows(i)(16).ToString
                drFirstNo(17) = da.Rows(i)(17).ToString
                drFirstNo(18) = da.Rows(i)(18).ToString
                drFirstNo(19) = da.Rows(i)(19).ToString
                drFirstNo(20) = da.Rows(i)(20).ToString
                drFirstNo(21) = da.Rows(i)(21).ToString
                drFirstNo(22) = da.Rows(i)(22).ToString
                drFirstNo(23) = da.Rows(i)(23).ToString
                drFirstNo(24) = da.Rows(i)(24).ToString
                drFirstNo(25) = da.Rows(i)(25).ToString
                drFirstNo(26) = da.Rows(i)(26).ToString

                stk.Rows.Add(drFirstNo)
            End If
        Next


        '继续添加 


        For Each Row As DataRow In sa.Rows
            ' bn is still 0 only for fee rows that no account row consumed; those get a negated
            ' row followed by a positive row.
            If Row("bn") = 0 Then

                Dim drFirst As DataRow
                drFirst = stk.NewRow
                drFirst(0) = Row(0)
                drFirst(1) = Row(1)
                drFirst(2) = Row(2)
                drFirst(3) = Row(3)
                ' Columns 4 to 6 take b4, b5 and b6, so customer, section and department line up
                ' with a3 to a5.
                drFirst(4) = Row(5)
                drFirst(5) = Row(6)
                drFirst(6) = Row(7)
                ' b7 to b16 are negated into columns 7 to 16, quantity included; b9 = 75 becomes
                ' -75.
                drFirst(7) = 0 - Row(8)
                drFirst(8) = 0 - Row(9)
                drFirst(9) = 0 - Row(10)
                drFirst(10) = 0 - Row(11)
                drFirst(11) = 0 - Row(12)
                drFirst(12) = 0 - Row(13)
                drFirst(13) = 0 - Row(14)
                drFirst(14) = 0 - Row(15)
                drFirst(15) = 0 - Row(16)
                drFirst(16) = 0 - Row(17)
                drFirst(17) = Row(18)
                drFirst(18) = Row(19)
                drFirst(19) = Row(20)
                drFirst(20) = Row(21)
                drFirst(21) = Row(22)
                drFirst(22) = Row(23)
                drFirst(23) = Row(24)
                ' The negated row's ProfitCenterNameC is b3, the fee object's profit center.
                drFirst(24) = Row(4)
                drFirst(25) = Row(26)
                drFirst(26) = Row(27)

                stk.Rows.Add(drFirst)

                Dim drEnd As DataRow
                drEnd = stk.NewRow
                ' The positive row repeats the amounts unchanged, with b3 in the customer column.
                ' For b9 = 75 this yields -75 under the fee object's center and +75 under the
                ' account's center.
                drEnd(0) = Row(0)
                drEnd(1) = Row(1)
                drEnd(2) = Row(2)
                drEnd(3) = Row(3)
                drEnd(4) = Row(4)
                drEnd(5) = Row(6)
                drEnd(6) = Row(7)
                drEnd(7) = Row(8)
                drEnd(8) = Row(9)
                drEnd(9) = Row(10)
                drEnd(10) = Row(11)
                drEnd(11) = Row(12)
                drEnd(12) = Row(13)
                drEnd(13) = Row(14)
                drEnd(14) = Row(15)
                drEnd(15) = Row(16)
                drEnd(16) = Row(17)
                drEnd(17) = Row(18)
                drEnd(18) = Row(19)
                drEnd(19) = Row(20)
                drEnd(20) = Row(21)
                drEnd(21) = Row(22)
                drEnd(22) = Row(23)
                drEnd(23) = Row(24)
                ' ProfitCenterNameC comes from the account's cost center at index 25.
                drEnd(24) = Row(25)
                drEnd(25) = Row(26)
                drEnd(26) = Row(27)
                stk.Rows.Add(drEnd)
            Else '添加费用收入 
                ' A consumed fee row adds only the positive copy, since its amounts were already
                ' subtracted from the matching account row.
                Dim drF As DataRow
                drF = stk.NewRow
                drF(0) = Row(0)
                drF(1) = Row(1)
                drF(2) = Row(2)
                drF(3) = Row(3)
                drF(4) = Row(4)
                drF(5) = Row(6)
                drF(6) = Row(7)
                drF(7) = Row(8)
                drF(8) = Row(9)
                drF(9) = Row(10)
                drF(10) = Row(11)
                drF(11) = Row(12)
                drF(12) = Row(13)
                drF(13) = Row(14)
                drF(14) = Row(15)
                drF(15) = Row(16)
                drF(16) = Row(17)
                drF(17) = Row(18)
                drF(18) = Row(19)
                drF(19) = Row(20)
                drF(20) = Row(21)
                drF(21) = Row(22)
                drF(22) = Row(23)
                drF(23) = Row(24)
                drF(24) = Row(25)
                drF(25) = Row(26)
                drF(26) = Row(27)

                stk.Rows.Add(drF)
            End If
        Next


        ' Sorting by MAs and rebuilding with ToTable groups each master code's rows together in a
        ' new table.
        stk.DefaultView.Sort = "MAs"
        stk = stk.DefaultView.ToTable()

        If costcenters <> "" Then


            ' The raw five characters, quotes included, serve directly as the ProfitCenterNo
            ' literal.
            Dim strsql1 As String = "select  ProfitCenterNameC from  MTProfitCenter where ProfitCenterNo=" & costcenters

            Dim metd2 As System.Data.DataTable = G_objService.DB_ExecSelectSQLTable(strsql1, False)
            ' If no profit center is found, stk is returned unfiltered.
            If metd2.Rows.Count > 0 Then
                ' Keeps rows whose ProfitCenterNameC contains the trimmed center name anywhere, so
                ' a name that appears inside a longer name also matches.
                stk.DefaultView.RowFilter = "ProfitCenterNameC  like'%" & Trim(metd2.Rows(0)(0).ToString) & "%'"
                stk = stk.DefaultView.ToTable()
            End If
        End If
        ' Rows are ordered by MAs and filtered only when the caller's filter named a cost center.
        Return stk

    End Function


End Class
