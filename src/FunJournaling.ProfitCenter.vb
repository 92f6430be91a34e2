Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill

    ''' <summary>
    ''' Returns one table that combines two queries. The first covers account rows that are not
    ''' inner fees (InnerFeeType &lt;&gt; 2), grouped per bill. The second covers inner-fee credit
    ''' rows (InnerFeeType = 2, CreditDebitType = 1), grouped the same way. The inner-fee amounts
    ''' are subtracted from the matching account row or added as rows of their own. The result is
    ''' sorted by MAs and, when the caller's filter named a cost center, narrowed by profit center
    ''' name. strsql is a SQL fragment beginning with " And ..." that is pasted straight into the
    ''' WHERE clauses.
    ''' </summary>
    Public Function GetprofitCenter(strsql As String) As DataTable
        ' Four trailing spaces pad the filter so the fixed-width Substring calls below stay in
        ' range when the cost center value ends the string. For " And A=1 And
        ' SvcAccount.Costcenter = '001'" (42 characters), the remainder read starts at index 43,
        ' which exists only because of this padding.
        strsql = strsql & "    "
        Dim strCostCenterno As String = ""
        ' IndexOf is case-sensitive here, and a match at index 0 is treated like no match. So the
        ' cost center clause is split out only when another condition comes before it.
        Dim CommitDetailno As Integer = strsql.IndexOf(" And SvcAccount.Costcenter")
        Dim strSql1 As String = ""
        Dim strSql0 As String = ""
        Dim value As String = ""
        If CommitDetailno > 0 Then
            ' strSql1 keeps the text before the marker; the original cost center clause is dropped
            ' and rebuilt in a wider form below.
            strSql1 = strsql.Substring(0, CommitDetailno)
            ' Skips the 26-character marker plus three more characters, expected to be " = ", so
            ' the index lands on the value; in the example the marker at 8 gives 37.
            CommitDetailno = CommitDetailno + 29
            ' Exactly five characters are taken as the value, such as '001' with its quotes; a
            ' longer value is cut to five characters.
            strCostCenterno = strsql.Substring(CommitDetailno, 5)
            ' Appends what follows the value after skipping one separator character. In the
            ' example that is the three padding spaces, so strSql1 becomes " And A=1   ".
            strSql1 = strSql1 & strsql.Substring(CommitDetailno + 6, strsql.Length - (CommitDetailno + 6))
            ' value keeps the bare five characters for the profit center lookup at the end; it
            ' stays empty when no marker was found, which skips that final filter.
            value = strCostCenterno
            ' The rebuilt clause accepts either the account's own cost center or the profit center
            ' of CUSTOMEROBJECT. It is used only in the inner-fee query, where CUSTOMEROBJECT is
            ' the account's fee object. For '001' it reads " and ( svcaccount.Costcenter = '001'
            ' or CUSTOMEROBJECT.profitCenterNo = '001') ".
            strCostCenterno = " and ( svcaccount.Costcenter = " & strCostCenterno & " or CUSTOMEROBJECT.profitCenterNo = " & strCostCenterno & ") "
        Else
            ' Without the marker both queries get the same filter and strCostCenterno stays empty.
            strSql1 = strsql
        End If
        Dim dtSql As New DataTable
        ' Account query. Its 27 columns (MAs, the constant 1, a1 to a22 with a212,
        ' ProfitCenterNameC, namec, lock date) fix the positions the merge reads by index, and dt1
        ' is cloned from its result. DISTINCT applies to the whole select list, not to MASTERCODE
        ' alone.
        Dim strSELECT As String = "SELECT DISTINCT(SVCHBILL.MASTERCODE) MAs,1,"
        ' AirSeaType 0, 3 and 6 get their own label text and every other value falls to the ELSE
        ' label; ImExType on the next line follows the same pattern with 0, 3, 4, 5 and 6.
        strSELECT = strSELECT & " (case when SVCHBILL.AIRSEATYPE=0 then '海运' when  SVCHBILL.AIRSEATYPE=3 then '跨流程' when  SVCHBILL.AIRSEATYPE=6 then '换单' else '空运' end ) a1,"
        strSELECT = strSELECT & " (case when SVCHBILL.IMEXTYPE=0 then '出口' when  SVCHBILL.IMEXTYPE=3 then '单项报关' when  SVCHBILL.IMEXTYPE=4 then '单项仓储' when  SVCHBILL.IMEXTYPE=5 then '单项内贸'  when  SVCHBILL.IMEXTYPE=6 then '换单' else'进口' end)a2,"
        strSELECT = strSELECT & " isnull(CUSTOMEROBJECT.OBJECTNAMEC,'')a3,isnull(OPSESSIONNO.SECTIONNAMEC,'')a4,isnull(OPDEPNO.DEPARTMENTNAMEC,'')a5,"
        ' a6 to a11 are credit (CreditDebitType 1) then debit (0) totals for CurrencyType 3, 1 and
        ' 0 in turn. They sum the stored TotalFeeAmount without conversion, round each row to two
        ' decimals before summing, and leave out account types 3 and 4.
        strSELECT = strSELECT & " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE<>2 AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a6,"
        strSELECT = strSELECT & " sum(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a7,"
        strSELECT = strSELECT & " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1  AND INNERFEETYPE<>2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a8,"
        strSELECT = strSELECT & " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1 AND SVCACCOUNT.CREDITDEBITTYPE =0 AND INNERFEETYPE<>2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a9,"
        strSELECT = strSELECT & " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0  AND INNERFEETYPE<>2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a10,"
        strSELECT = strSELECT & " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0 AND INNERFEETYPE<>2 AND SVCACCOUNT.CREDITDEBITTYPE =0  AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a11,"
        ' a12 and a13 convert each amount with its ExchangeRate, using 1 when the rate is zero or
        ' negative. A credit of 100 at rate 7.1 adds 710.00 to a12; a debit of 50 with rate 0 adds
        ' 50.00 to a13.
        strSELECT = strSELECT & " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a12,"
        strSELECT = strSELECT & " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a13,"
        ' a14 subtracts the two unrounded sums and rounds only the difference, so it can differ by
        ' a cent from a12 minus a13; with the example above it is 660.00.
        strSELECT = strSELECT & " Convert(decimal(18,2),(SUM(ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))-SUM(ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))) a14,"
        ' Quantity, weight, volume and fee weight are rounded to 0, 2, 3 and 2 decimals per row
        ' before summing.
        strSELECT = strSELECT & " Sum(Convert(decimal(18,0),SVCHBILL.PREQTY))a15,Sum(Convert(decimal(18,2),SVCHBILL.PREWT))a16,Sum(Convert(decimal(18,3),SVCHBILL.PREVOL))a17,sum(Convert(decimal(18,2),SVCHBILL.PREFEEWEIGHTCOUNT)) a18,DBO.FUN_FMSGETEQUALTOCOUNT(SVCHBILL.HBILLID)a19,"
        ' Dates not after the 1900-01-01 sentinel become empty text; other dates use style 120,
        ' yyyy-mm-dd hh:mi:ss.
        strSELECT = strSELECT & " ( case  when SvcHBill.MAKINGDATE >'1900-01-01 00:00:00.000' then CONVERT(varchar(100),SvcHBill.MAKINGDATE,120) else '' end)a20,"
        ' a212 shows the ETD date when ImExType is 0 and the ETA date otherwise, again with the
        ' sentinel turned into empty text; a null LockFeeDate comes out as '1900-01-01'.
        strSELECT = strSELECT & " (CASE WHEN SVCHBILL.IMEXTYPE =0 THEN (case when SVCHBILL.ETDDATE ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETDDATE,120) end) ELSE (case when SVCHBILL.ETADate ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETADate,120) end) END ) a212,ltrim(SvcOrderBill.AirCarrierCode)+LTRIM(SvcOrderBill.DRCode) a22,Costcenter.ProfitCenterNameC,isnull(HBLSalesNo.EmployeeNameC,'') namec,ISNULL(CONVERT(varchar(10),SvcAccount.LockFeeDate,120),'1900-01-01') "
        strSELECT = strSELECT & " FROM SVCACCOUNT LEFT JOIN SVCHBILL  ON SVCACCOUNT.HBILLID =SVCHBILL.HBILLID LEFT JOIN SVCORDERCUSTOMER ON SVCHBILL.ORDERCUSTOMERID =SVCORDERCUSTOMER.ORDERCUSTOMERID "
        strSELECT = strSELECT & " LEFT JOIN MTOBJECT AS CUSTOMEROBJECT ON SVCORDERCUSTOMER.CUSTOMERNO = CUSTOMEROBJECT.OBJECTNO "
        strSELECT = strSELECT & " LEFT JOIN MTSECTION AS OPSESSIONNO ON SVCHBILL.OPSESSIONNO = OPSESSIONNO.SECTIONNO  "
        strSELECT = strSELECT & " LEFT JOIN MTSECTION AS SECTIONNO ON SVCHBILL.SECTIONNO = SECTIONNO.SECTIONNO  LEFT JOIN MTDEPARTMENT AS OPDEPNO ON SVCHBILL.OPDEPNO = OPDEPNO.DEPARTMENTNO  "
        strSELECT = strSELECT & " LEFT JOIN SVCORDERSEA ON SVCHBILL.ORDERSEAID =SVCORDERSEA.ORDERSEAID  left join MTProfitCenter as Costcenter ON SvcAccount.Costcenter=Costcenter.ProfitCenterNo "
        strSELECT = strSELECT & " LEFT join svcorderbill on svchbill.orderbillID=svcorderbill.orderbillID LEFT join  OMSLSOrder on SvcHBill.OMSLSOrderID=OMSLSOrder.OMSLSOrderID left join MTEmployee as HBLSalesNo on SvcHBill.HBLSalesNo=HBLSalesNo.EmployeeNo"
        ' HBILLID > 0 and the two IS NOT NULL tests reject rows that the LEFT JOINs left
        ' unmatched, so the bill, customer object and cost center joins act as inner joins. The
        ' full caller filter is appended, including the original cost center clause.
        strSELECT = strSELECT & " WHERE SVCHBILL.HBILLID > 0 And SVCHBILL.DELETEFLAG <> 1 And SvcAccount.InnerFeeType <> 2 And SvcAccount.AccountType <> 4 and ProfitCenterNameC is not null and OBJECTNAMEC is not null  " & strsql
        ' HBillID, the cost center name, the sales person and the lock date text are all grouping
        ' keys. A bill whose fees were locked on two dates therefore yields two rows with the same
        ' MAs.
        strSELECT = strSELECT & " GROUP BY SVCHBILL.MasterCode,SVCHBILL.AirSeaType,SVCHBILL.ImExType,CUSTOMEROBJECT.OBJECTNAMEC,OPSESSIONNO.SECTIONNAMEC,OPDEPNO.DEPARTMENTNAMEC,SVCHBILL.HBillID,SVCHBILL.MakingDate,SVCHBILL.ETDDate,SVCHBILL.ETADate,svcorderbill.AirCarrierCode,svcorderbill.DRCode,OMSLSOrder.CustomerCode,SVCHBILL.BLCode,OMSLSOrder.POSONo,CONVERT(varchar(10),SvcAccount.LockFeeDate,120),Costcenter.ProfitCenterNameC,HBLSalesNo.EmployeeNameC "

        ' Inner-fee query with the same columns plus b3, the fee object's profit center name,
        ' inserted before the customer name, and a trailing constant bn = 0, giving 29 columns.
        ' Each b amount therefore sits one position right of its a counterpart: b7 at index 8
        ' pairs with a6 at index 7.
        Dim strSELECT0 As String = "SELECT DISTINCT(SVCHBILL.MASTERCODE) MAs,1,(case when SVCHBILL.AIRSEATYPE=0 then '海运' when  SVCHBILL.AIRSEATYPE=3 then '跨流程' " & _
            " when  SVCHBILL.AIRSEATYPE=6 then '换单' else '空运' end ) b1"
        strSELECT0 = strSELECT0 & " ,(case when SVCHBILL.IMEXTYPE=0 then '出口' when  SVCHBILL.IMEXTYPE=3 then '单项报关' when  SVCHBILL.IMEXTYPE=4 then '单项仓储' when  SVCHBILL.IMEXTYPE=5 then '单项内贸'  when  SVCHBILL.IMEXTYPE=6 then '换单' else'进口' end) b2" & _
            " ,isnull(mtcenter.ProfitCenterNameC,'') b3,isnull(CUSTOMEROBJECTs.OBJECTNAMEC,'') b4,isnull(OPSESSIONNO.SECTIONNAMEC,'') b5,isnull(OPDEPNO.DEPARTMENTNAMEC,'') b6," & _
            " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE = 2 AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b7," & _
            "sum(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b8," & _
            "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1  AND INNERFEETYPE = 2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b9," & _
            "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1 AND SVCACCOUNT.CREDITDEBITTYPE =0 AND INNERFEETYPE = 2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b10," & _
            "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0  AND INNERFEETYPE = 2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b11," & _
            "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0 AND INNERFEETYPE = 2 AND SVCACCOUNT.CREDITDEBITTYPE =0  AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b12," & _
            "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b13," & _
            "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b14," & _
            "Convert(decimal(18,2),(SUM(ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND " & _
            "ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))-SUM(ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))) b15," & _
            "Sum(Convert(decimal(18,0),SVCHBILL.PREQTY)) b16,Sum(Convert(decimal(18,2),SVCHBILL.PREWT)) b17,Sum(Convert(decimal(18,3),SVCHBILL.PREVOL)) b18,sum(Convert(decimal(18,2),SVCHBILL.PREFEEWEIGHTCOUNT)) b19,DBO.FUN_FMSGETEQUALTOCOUNT(SVCHBILL.HBILLID) b20,( case  when SvcHBill.MAKINGDATE >'1900-01-01 00:00:00.000' then CONVERT(varchar(100),SvcHBill.MAKINGDATE,120) else '' end) b21,(CASE WHEN SVCHBILL.IMEXTYPE =0 THEN (case when SVCHBILL.ETDDATE ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETDDATE,120) end) ELSE (case when SVCHBILL.ETADate ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETADate,120) end) END ) b22,ltrim(SvcOrderBill.AirCarrierCode)+LTRIM(SvcOrderBill.DRCode) b23,Costcenter.ProfitCenterNameC,isnull(HBLSalesNo.EmployeeNameC,'') namec,ISNULL(CONVERT(varchar(10),SvcAccount.LockFeeDate,120),'1900-01-01')"
        strSELECT0 = strSELECT0 & ",0 bn FROM SVCACCOUNT LEFT JOIN SVCHBILL  ON SVCACCOUNT.HBILLID =SVCHBILL.HBILLID LEFT JOIN SVCORDERCUSTOMER ON SVCHBILL.ORDERCUSTOMERID =SVCORDERCUSTOMER.ORDERCUSTOMERID "
        ' Two MTOBJECT joins: CUSTOMEROBJECT is the account's fee object and supplies b3 and the
        ' rebuilt center clause, while CUSTOMEROBJECTs is the bill's customer and supplies b4.
        strSELECT0 = strSELECT0 & " LEFT JOIN MTOBJECT AS CUSTOMEROBJECT ON SvcAccount.FeeObjectNo = CUSTOMEROBJECT.OBJECTNO"
        strSELECT0 = strSELECT0 & " LEFT JOIN MTOBJECT AS CUSTOMEROBJECTs ON SVCORDERCUSTOMER.CustomerNo = CUSTOMEROBJECTs.OBJECTNO"
        strSELECT0 = strSELECT0 & " LEFT JOIN MTSECTION AS OPSESSIONNO ON SVCHBILL.OPSESSIONNO = OPSESSIONNO.SECTIONNO  "
        strSELECT0 = strSELECT0 & " LEFT JOIN MTProfitCenter AS mtcenter ON CUSTOMEROBJECT.profitCenterNo = mtcenter.ProfitCenterNo  "
        strSELECT0 = strSELECT0 & " LEFT JOIN MTSECTION AS SECTIONNO ON SVCHBILL.SECTIONNO = SECTIONNO.SECTIONNO  LEFT JOIN MTDEPARTMENT AS OPDEPNO ON SVCHBILL.OPDEPNO = OPDEPNO.DEPARTMENTNO  "
        strSELECT0 = strSELECT0 & " LEFT JOIN SVCORDERSEA ON SVCHBILL.ORDERSEAID =SVCORDERSEA.ORDERSEAID  left join MTProfitCenter as Costcenter ON SvcAccount.Costcenter=Costcenter.ProfitCenterNo"
        strSELECT0 = strSELECT0 & " left join svcorderbill on svchbill.orderbillID=svcorderbill.orderbillID LEFT join  OMSLSOrder on SvcHBill.OMSLSOrderID=OMSLSOrder.OMSLSOrderID   left join MTEmployee as HBLSalesNo on SvcHBill.HBLSalesNo=HBLSalesNo.EmployeeNo"
        ' Only credit rows are kept, so b8, b10, b12 and b14 are always 0 and b15 equals b13. The
        ' filter without the marker plus the rebuilt clause lets a fee in when either its cost
        ' center or its fee object's profit center is the requested one.
        strSELECT0 = strSELECT0 & " WHERE SVCHBILL.HBILLID > 0 And SVCHBILL.DELETEFLAG <> 1 And SVCACCOUNT.INNERFEETYPE = 2 And SVCACCOUNT.ACCOUNTTYPE <> 4 And SvcAccount.CreditDebitType = 1  and mtcenter.ProfitCenterNameC is not null and CUSTOMEROBJECTs.OBJECTNAMEC is not null  " & strSql1 & strCostCenterno
        strSELECT0 = strSELECT0 & " GROUP BY Costcenter.ProfitCenterNameC,SVCHBILL.MasterCode,SVCHBILL.AirSeaType,SVCHBILL.ImExType,CUSTOMEROBJECTs.OBJECTNAMEC,mtcenter.ProfitCenterNameC,OPSESSIONNO.SECTIONNAMEC,OPDEPNO.DEPARTMENTNAMEC,SVCHBILL.HBillID,SVCHBILL.MakingDate,SVCHBILL.ETDDate,SVCHBILL.ETADate,svcorderbill.AirCarrierCode,svcorderbill.DRCode,OMSLSOrder.CustomerCode,SVCHBILL.BLCode,OMSLSOrder.POSONo,CONVERT(varchar(10),SvcAccount.LockFeeDate,120),HBLSalesNo.EmployeeNameC "
        ' The fee result is fetched first, and its bn cells are later changed in memory to mark
        ' rows as consumed.
        Dim dtSql0 As DataTable = G_objService.DB_ExecSelectSQLTable(strSELECT0, False)
        dtSql = G_objService.DB_ExecSelectSQLTable(strSELECT, False)
        ' Clone copies only the account result's columns, so every row added to dt1 must follow
        ' the account layout by position.
        Dim dt1 As DataTable = dtSql.Clone()
        For m As Integer = 0 To dtSql.Rows.Count - 1
            ' Finds fee rows with the same MAs that are still unused (bn = 0). l1 is a deferred
            ' query that runs again on each Count and First call, which is why bn is set only
            ' after all amounts have been read.
            Dim l1 As IEnumerable(Of DataRow) = (From o0 In dtSql0.AsEnumerable() Where o0("MAs").ToString = dtSql.Rows(m)(0).ToString() AndAlso o0("bn") = 0).Select(Function(o) o)
            If l1.Count > 0 Then
                ' Several account rows sharing an MAs each take the next unused fee row in dtSql0
                ' order; account rows beyond the number of fee rows get no deduction.
                Dim r = l1.First()
                Dim dr1 As DataRow = dt1.NewRow()
                dr1(0) = dtSql.Rows(m).Item(0).ToString
                dr1(1) = dtSql.Rows(m).Item(1).ToString
                dr1(2) = dtSql.Rows(m).Item(2).ToString
                dr1(3) = dtSql.Rows(m).Item(3).ToString
                dr1(4) = dtSql.Rows(m).Item(4).ToString
                dr1(5) = dtSql.Rows(m).Item(5).ToString
                dr1(6) = dtSql.Rows(m).Item(6).ToString
                ' Columns 7 to 15 become a6 to a14 minus b7 to b15. For example, a6 = 500.00 and
                ' b7 = 120.00 gives 380. Val turns empty or non-numeric text into 0.
                dr1(7) = Val(dtSql.Rows(m).Item(7).ToString) - Val(l1.First()("b7"))
                dr1(8) = Val(dtSql.Rows(m).Item(8).ToString) - Val(l1.First()("b8"))
                dr1(9) = Val(dtSql.Rows(m).Item(9).ToString) - Val(l1.First()("b9"))
                dr1(10) = Val(dtSql.Rows(m).Item(10).ToString) - Val(l1.First()("b10"))
                dr1(11) = Val(dtSql.Rows(m).Item(11).ToString) - Val(l1.First()("b11"))
                dr1(12) = Val(dtSql.Rows(m).Item(12).ToString) - Val(l1.First()("b12"))
                dr1(13) = Val(dtSql.Rows(m).Item(13).ToString) - Val(l1.First()("b13"))
                dr1(14) = Val(dtSql.Rows(m).Item(14).ToString) - Val(l1.First()("b14"))
                ' This column is converted implicitly from text rather than through Val, so
                ' non-numeric text raises a conversion error instead of becoming 0.
                dr1(15) = dtSql.Rows(m).Item(15).ToString - Val(l1.First()("b15"))
                dr1(16) = dtSql.Rows(m).Item(16).ToString
                dr1(17) = dtSql.Rows(m).Item(17).ToString
                dr1(18) = dtSql.Rows(m).Item(18).ToString
                dr1(19) = dtSql.Rows(m).Item(19).ToString
                dr1(20) = dtSql.Rows(m).Item(20).ToString
                dr1(21) = dtSql.Rows(m).Item(21).ToString
                dr1(22) = dtSql.Rows(m).Item(22).ToString
                dr1(23) = dtSql.Rows(m).Item(23).ToString
                dr1(24) = dtSql.Rows(m).Item(24).ToString
                dr1(25) = dtSql.Rows(m).Item(25).ToString
                dr1(26) = dtSql.Rows(m).Item(26).ToString
                dt1.Rows.Add(dr1)
                ' Marks the fee row consumed so the second loop adds only its positive copy.
                r.Item("bn") = 1
            Else
                ' No unused fee row matched, so the account row is copied unchanged as text.
                Dim dr1 As DataRow = dt1.NewRow()
                dr1(0) = dtSql.Rows(m).Item(0).ToString
                dr1(1) = dtSql.Rows(m).Item(1).ToString
                dr1(2) = dtSql.Rows(m).Item(2).ToString
                dr1(3) = dtSql.Rows(m).Item(3).ToString
                dr1(4) = dtSql.Rows(m).Item(4).ToString
                dr1(5) = dtSql.Rows(m).Item(5).ToString
                dr1(6) = dtSql.Rows(m).Item(6).ToString
                dr1(7) = dtSql.Rows(m).Item(7).ToString
                dr1(8) = dtSql.Rows(m).Item(8).ToString
                dr1(9) = dtSql.Rows(m).Item(9).ToString
                dr1(10) = dtSql.Rows(m).Item(10).ToString
                dr1(11) = dtSql.Rows(m).Item(11).ToString
                dr1(12) = dtSql.Rows(m).Item(12).ToString
                dr1(13) = dtSql.Rows(m).Item(13).ToString
                dr1(14) = dtSql.Rows(m).Item(14).ToString
                dr1(15) = dtSql.Rows(m).Item(15).ToString
                dr1(16) = dtSql.Rows(m).Item(16).ToString
                dr1(17) = dtSql.Rows(m).Item(17).ToString
                dr1(18) = dtSql.Rows(m).Item(18).ToString
                dr1(19) = dtSql.Rows(m).Item(19).ToString
                dr1(20) = dtSql.Rows(m).Item(20).ToString
                dr1(21) = dtSql.Rows(m).Item(21).ToString
                dr1(22) = dtSql.Rows(m).Item(22).ToString
                dr1(23) = dtSql.Rows(m).Item(23).ToString
                dr1(24) = dtSql.Rows(m).Item(24).ToString
                dr1(25) = dtSql.Rows(m).Item(25).ToString
                dr1(26) = dtSql.Rows(m).Item(26).ToString
                dt1.Rows.Add(dr1)
            End If
        Next
        ' Every fee row adds a positive row; fee rows that no account row consumed add a negated
        ' row first.
        For Each r4 As DataRow In dtSql0.Rows
            If r4.Item("bn") = 0 Then
                Dim dr2 As DataRow = dt1.NewRow()
                dr2(0) = r4(0)
                dr2(1) = r4(1)
                dr2(2) = r4(2)
                dr2(3) = r4(3)
                ' Columns 4 to 6 take b4, b5 and b6, skipping b3, so the customer, section and
                ' department line up with a3, a4 and a5.
                dr2(4) = r4(5)
                dr2(5) = r4(6)
                dr2(6) = r4(7)
                ' b7 to b16 are negated into columns 7 to 16, so the quantity column is negated
                ' here too; b7 = 120 gives -120.
                dr2(7) = 0 - r4(8)
                dr2(8) = 0 - r4(9)
                dr2(9) = 0 - r4(10)
                dr2(10) = 0 - r4(11)
                dr2(11) = 0 - r4(12)
                dr2(12) = 0 - r4(13)
                dr2(13) = 0 - r4(14)
                dr2(14) = 0 - r4(15)
                dr2(15) = 0 - r4(16)
                dr2(16) = 0 - r4(17)
                dr2(17) = r4(18)
                dr2(18) = r4(19)
                dr2(19) = r4(20)
                dr2(20) = r4(21)
                dr2(21) = r4(22)
                dr2(22) = r4(23)
                dr2(23) = r4(24)
                ' The ProfitCenterNameC column of the negated row carries b3, the fee object's
                ' profit center.
                dr2(24) = r4(4)
                dr2(25) = r4(26)
                dr2(26) = r4(27)
                dt1.Rows.Add(dr2)

                ' The positive row keeps the amounts as they are and puts b3 into the customer
                ' column. For an unconsumed fee of 120 this gives -120 under the fee object's
                ' center and +120 under the account's center, and the two cancel in a total.
                Dim dr3 As DataRow = dt1.NewRow()
                dr3(0) = r4(0)
                dr3(1) = r4(1)
                dr3(2) = r4(2)
                dr3(3) = r4(3)
                dr3(4) = r4(4)
                dr3(5) = r4(6)
                dr3(6) = r4(7)
                dr3(7) = r4(8)
                dr3(8) = r4(9)
                dr3(9) = r4(10)
                dr3(10) = r4(11)
                dr3(11) = r4(12)
                dr3(12) = r4(13)
                dr3(13) = r4(14)
                dr3(14) = r4(15)
                dr3(15) = r4(16)
                dr3(16) = r4(17)
                dr3(17) = r4(18)
                dr3(18) = r4(19)
                dr3(19) = r4(20)
                dr3(20) = r4(21)
                dr3(21) = r4(22)
                dr3(22) = r4(23)
                dr3(23) = r4(24)
                ' ProfitCenterNameC here comes from the account's own cost center at index 25.
                dr3(24) = r4(25)
                dr3(25) = r4(26)
                dr3(26) = r4(27)
                dt1.Rows.Add(dr3)
            Else
                ' A consumed fee row adds only this positive copy, because its amounts were
                ' already subtracted from the matching account row.
                Dim dr3 As DataRow = dt1.NewRow()
                dr3(0) = r4(0)
                dr3(1) = r4(1)
                dr3(2) = r4(2)
                dr3(3) = r4(3)
                dr3(4) = r4(4)
                dr3(5) = r4(6)
                dr3(6) = r4(7)
                dr3(7) = r4(8)
                dr3(8) = r4(9)
                dr3(9) = r4(10)
                dr3(10) = r4(11)
                dr3(11) = r4(12)
                dr3(12) = r4(13)
                dr3(13) = r4(14)
                dr3(14) = r4(15)
                dr3(15) = r4(16)
                dr3(16) = r4(17)
                dr3(17) = r4(18)
                dr3(18) = r4(19)
                dr3(19) = r4(20)
                dr3(20) = r4(21)
                dr3(21) = r4(22)
                dr3(22) = r4(23)
                dr3(23) = r4(24)
                dr3(24) = r4(25)
                dr3(25) = r4(26)
                dr3(26) = r4(27)
                dt1.Rows.Add(dr3)

            End If
        Next
        ' Sorting by MAs and rebuilding with ToTable places all rows of one master code together;
        ' ToTable returns a new table, so dt1 is replaced.
        dt1.DefaultView.Sort = "MAs"
        dt1 = dt1.DefaultView.ToTable()
        If value <> "" Then
            ' value still holds the raw five characters, quotes included, and is used directly as
            ' the ProfitCenterNo literal.
            Dim strSELECT11 As String = "select  ProfitCenterNameC from  MTProfitCenter where ProfitCenterNo=" & value

            Dim dtSql1 As DataTable = G_objService.DB_ExecSelectSQLTable(strSELECT11, False)
            ' If no profit center row is found, the table is returned unfiltered.
            If dtSql1.Rows.Count > 0 Then
                ' Keeps rows whose ProfitCenterNameC contains the center's name anywhere, with
                ' single quotes doubled so the filter literal stays well formed. Negated rows
                ' survive by the fee object's center name they carry; positive fee rows survive by
                ' the account's center name.
                dt1.DefaultView.RowFilter = "ProfitCenterNameC  like'%" & Trim(dtSql1.Rows(0).Item(0).ToString).Replace("'", "''") & "%'"
                dt1 = dt1.DefaultView.ToTable()
            End If
        End If
        Return dt1
    End Function

End Class
