Imports AWSysBase
Imports Newtonsoft.Json

Partial Public Class FunJournaling : Inherits AWFMSMainBase.SvcHBill

    ''' <summary>
    ''' Builds a per-master-bill profit table in three parts: external fee totals from the first
    ''' query, internal-fee (INNERFEETYPE 2) credits from the second, and, when strsql1 is not
    ''' empty, order-bill rows for INNERTYPE 200 and 100. All rows go into the 27-column schema of
    ''' the first query and are sorted by MAs. When strsql carried a SvcAccount.Costcenter
    ''' condition, only rows whose profit-center name contains that center's name are kept. strsql
    ''' and strsql1 are raw SQL fragments appended after fixed WHERE conditions, so each must start
    ''' with its own " and".
    ''' </summary>
    Public Function GetGroupprofitCenterNew(ByVal strsql As String, ByVal strsql1 As String) As DataTable

        ' The four trailing spaces give the fixed-length Substring calls below room when the
        ' cost-center value sits at the very end of strsql.
        strsql = strsql + "    "
        Dim strComCond As String = ""
        Dim myStart As Integer
        ' IndexOf is case-sensitive and the check is > 0, so the condition is only split out when
        ' it is written with exactly this casing and does not start the string.
        myStart = strsql.IndexOf(" And SvcAccount.Costcenter")
        Dim str1 As String
        str1 = ""
        Dim str2 As String
        str2 = ""
        If myStart > 0 Then
            str1 = strsql.Substring(0, myStart)
            ' Skips the 26 characters of the search text plus three more (the " = " of a condition
            ' like " And SvcAccount.Costcenter = '012'") to land on the value. It then takes five
            ' characters as the quoted code and drops one more separator. Trace: strsql " and X=1
            ' And SvcAccount.Costcenter = '012'" gives str1 " and X=1" followed by padding spaces,
            ' and str2 "'012'".
            myStart = myStart + 29
            strComCond = strsql.Substring(myStart, 5)
            str1 = str1 + strsql.Substring(myStart + 6, strsql.Length - (myStart + 6))
            str2 = strComCond
            ' In the internal-fee query the center matches either the account's cost center or the
            ' profit center of the fee object (CUSTOMEROBJECT there joins on FeeObjectNo). The
            ' first query still receives the unsplit strsql.
            strComCond = " and ( svcaccount.Costcenter = " & strComCond & " or CUSTOMEROBJECT.profitCenterNo = " & strComCond & ") "
        Else
            ' Without a cost-center condition str2 stays empty, so the final profit-center filter
            ' is skipped.
            str1 = strsql
        End If
        Dim Table As New DataTable
        Dim strSQTemp As String
        ' Output column positions relied on by the copy loops: 0 MAs, 1 constant 1, 2–3 code
        ' labels, 4 customer name, 5 section, 6 department, 7–15 amounts, 16–20 quantity figures,
        ' 21–23 dates and carrier code, 24 ProfitCenterNameC, 25 salesperson name, 26 lock-fee
        ' date.
        strSQTemp = "SELECT DISTINCT(SVCHBILL.MASTERCODE) MAs,1,"


        ' Codes without their own branch fall to the ELSE label: any AIRSEATYPE other than 0 or 3,
        ' and any IMEXTYPE other than 0, 3, 4 or 5, get the last label of their CASE.
        strSQTemp = strSQTemp + " (case when SVCHBILL.AIRSEATYPE=0 then '海运' when  SVCHBILL.AIRSEATYPE=3 then '跨流程' else '空运' end ) a1,"
        strSQTemp = strSQTemp + " (case when SVCHBILL.IMEXTYPE=0 then '出口' when  SVCHBILL.IMEXTYPE=3 then '单项报关' when  SVCHBILL.IMEXTYPE=4 then '单项仓储' when  SVCHBILL.IMEXTYPE=5 then '单项内贸' else'进口' end)a2,"
        strSQTemp = strSQTemp + " isnull(CUSTOMEROBJECT.OBJECTNAMEC,'')a3,isnull(OPSESSIONNO.SECTIONNAMEC,'')a4,isnull(OPDEPNO.DEPARTMENTNAMEC,'')a5,"

        ' a6–a11 split amounts by CURRENCYTYPE 3, 1 and 0, each as a credit (CREDITDEBITTYPE 1)
        ' and debit (0) pair in the fee's own currency. Accounts with INNERFEETYPE 2 or
        ' ACCOUNTTYPE 3 or 4 add nothing.
        strSQTemp = strSQTemp + " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE<>2 AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a6,"
        strSQTemp = strSQTemp + " sum(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a7,"
        strSQTemp = strSQTemp + " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1  AND INNERFEETYPE<>2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a8,"
        strSQTemp = strSQTemp + " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1 AND SVCACCOUNT.CREDITDEBITTYPE =0 AND INNERFEETYPE<>2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a9,"
        strSQTemp = strSQTemp + " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0  AND INNERFEETYPE<>2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a10,"
        strSQTemp = strSQTemp + " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0 AND INNERFEETYPE<>2 AND SVCACCOUNT.CREDITDEBITTYPE =0  AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a11,"
        ' a12 and a13 convert every currency with EXCHANGERATE, using 1 when the rate is zero or
        ' negative. For example, an amount of 100 at rate 7 adds 700, and at rate 0 it adds 100.
        strSQTemp = strSQTemp + " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a12,"
        strSQTemp = strSQTemp + " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))a13,"
        ' a14 is computed from the unrounded sums and rounded once, while a12 and a13 round each
        ' row before summing, so a14 can differ by a cent from subtracting those two columns.
        strSQTemp = strSQTemp + " Convert(decimal(18,2),(SUM(ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))-SUM(ISNULL((CASE WHEN  INNERFEETYPE<>2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))) a14,"

        ' The quantity sums use differing scales (0, 2, 3 and 2 decimals). a19 is whatever
        ' FUN_FMSGETEQUALTOCOUNT returns for the house bill.
        strSQTemp = strSQTemp + " Sum(Convert(decimal(18,0),SVCHBILL.PREQTY))a15,Sum(Convert(decimal(18,2),SVCHBILL.PREWT))a16,Sum(Convert(decimal(18,3),SVCHBILL.PREVOL))a17,sum(Convert(decimal(18,2),SVCHBILL.PREFEEWEIGHTCOUNT)) a18,DBO.FUN_FMSGETEQUALTOCOUNT(SVCHBILL.HBILLID)a19,"
        ' A MAKINGDATE not after the fixed minimum date, or an ETD/ETA equal to it, comes out as
        ' empty text. a212 shows ETDDATE for IMEXTYPE 0 and ETADate for every other type.
        strSQTemp = strSQTemp + " ( case  when SvcHBill.MAKINGDATE >'1900-01-01 00:00:00.000' then CONVERT(varchar(100),SvcHBill.MAKINGDATE,120) else '' end)a20,"
        strSQTemp = strSQTemp + " (CASE WHEN SVCHBILL.IMEXTYPE =0 THEN (case when SVCHBILL.ETDDATE ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETDDATE,120) end) ELSE (case when SVCHBILL.ETADate ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETADate,120) end) END ) a212,ltrim(SvcOrderBill.AirCarrierCode)+LTRIM(SvcOrderBill.DRCode) a22,Costcenter.ProfitCenterNameC,isnull(HBLSalesNo.EmployeeNameC,'') namec,ISNULL(CONVERT(varchar(10),SvcAccount.LockFeeDate,120),'1900-01-01')  FROM SVCACCOUNT LEFT JOIN SVCHBILL  ON SVCACCOUNT.HBILLID =SVCHBILL.HBILLID LEFT JOIN SVCORDERCUSTOMER ON SVCHBILL.ORDERCUSTOMERID =SVCORDERCUSTOMER.ORDERCUSTOMERID "
        strSQTemp = strSQTemp + "      LEFT JOIN MTOBJECT AS CUSTOMEROBJECT ON SVCORDERCUSTOMER.CUSTOMERNO = CUSTOMEROBJECT.OBJECTNO "
        strSQTemp = strSQTemp + "    LEFT JOIN MTSECTION AS OPSESSIONNO ON SVCHBILL.OPSESSIONNO = OPSESSIONNO.SECTIONNO  "
        strSQTemp = strSQTemp + "    LEFT JOIN MTSECTION AS SECTIONNO ON SVCHBILL.SECTIONNO = SECTIONNO.SECTIONNO  LEFT JOIN MTDEPARTMENT AS OPDEPNO ON SVCHBILL.OPDEPNO = OPDEPNO.DEPARTMENTNO  "
        strSQTemp = strSQTemp + "    LEFT JOIN SVCORDERSEA ON SVCHBILL.ORDERSEAID =SVCORDERSEA.ORDERSEAID  left join MTProfitCenter as Costcenter ON SvcAccount.Costcenter=Costcenter.ProfitCenterNo "
        strSQTemp = strSQTemp + "     left join svcorderbill on svchbill.orderbillID=svcorderbill.orderbillID LEFT join  OMSLSOrder on SvcHBill.OMSLSOrderID=OMSLSOrder.OMSLSOrderID left join MTEmployee as HBLSalesNo on SvcHBill.HBLSalesNo=HBLSalesNo.EmployeeNo"
        ' The not-null tests on ProfitCenterNameC and OBJECTNAMEC drop accounts with no matched
        ' cost center or customer, so those left joins behave as inner joins. strsql is appended
        ' directly after them.
        strSQTemp = strSQTemp + "    WHERE SVCHBILL.HBILLID > 0 And SVCHBILL.DELETEFLAG <> 1 And SvcAccount.InnerFeeType <> 2 And SvcAccount.AccountType <> 4 and ProfitCenterNameC is not null and OBJECTNAMEC is not null  " & strsql

        ' Accounts whose cost center is '044' are kept only when the bill's OPSessionNo is '025';
        ' every other cost center passes.
        strSQTemp = strSQTemp + " and (svchbill.OPSessionNo='025' or svcaccount.Costcenter<>'044') "
        ' HBillID and the lock-fee date are in the GROUP BY, so one MasterCode can yield several
        ' rows, one per house bill and lock date.
        strSQTemp = strSQTemp + "     GROUP BY SVCHBILL.MasterCode,SVCHBILL.AirSeaType,SVCHBILL.ImExType,CUSTOMEROBJECT.OBJECTNAMEC,OPSESSIONNO.SECTIONNAMEC,OPDEPNO.DEPARTMENTNAMEC,SVCHBILL.HBillID,SVCHBILL.MakingDate,SVCHBILL.ETDDate,SVCHBILL.ETADate,svcorderbill.AirCarrierCode,svcorderbill.DRCode,OMSLSOrder.CustomerCode,SVCHBILL.BLCode,OMSLSOrder.POSONo,CONVERT(varchar(10),SvcAccount.LockFeeDate,120),Costcenter.ProfitCenterNameC,HBLSalesNo.EmployeeNameC "
        Dim strSQTemp1 As String
        ' The internal-fee query inserts b3 (profit-center name of the fee object) at position 4.
        ' From b4 on, each column therefore sits one place later than its counterpart in the first
        ' query. The trailing bn (index 28) starts at 0 and records whether a row has been merged.
        strSQTemp1 = "SELECT DISTINCT(SVCHBILL.MASTERCODE) MAs,1,(case when SVCHBILL.AIRSEATYPE=0 then '海运' when  SVCHBILL.AIRSEATYPE=3 then '跨流程' else '空运' end ) b1,(case when SVCHBILL.IMEXTYPE=0 then '出口' when  SVCHBILL.IMEXTYPE=3 then '单项报关' when  SVCHBILL.IMEXTYPE=4 then '单项仓储' when  SVCHBILL.IMEXTYPE=5 then '单项内贸' else'进口' end) b2,isnull(mtcenter.ProfitCenterNameC,'') b3,isnull(CUSTOMEROBJECTs.OBJECTNAMEC,'') b4,isnull(OPSESSIONNO.SECTIONNAMEC,'') b5,isnull(OPDEPNO.DEPARTMENTNAMEC,'') b6,"

        strSQTemp1 = strSQTemp1 + " SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE = 2 AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b7,"
        strSQTemp1 = strSQTemp1 + "sum(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=3 AND INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b8,"
        strSQTemp1 = strSQTemp1 + "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1  AND INNERFEETYPE = 2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b9,"
        strSQTemp1 = strSQTemp1 + "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=1 AND SVCACCOUNT.CREDITDEBITTYPE =0 AND INNERFEETYPE = 2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b10,"
        strSQTemp1 = strSQTemp1 + "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0  AND INNERFEETYPE = 2 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4 AND SVCACCOUNT.CREDITDEBITTYPE =1  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b11,"
        strSQTemp1 = strSQTemp1 + "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN SVCACCOUNT.CURRENCYTYPE=0 AND INNERFEETYPE = 2 AND SVCACCOUNT.CREDITDEBITTYPE =0  AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b12,"


        strSQTemp1 = strSQTemp1 + "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b13,"
        strSQTemp1 = strSQTemp1 + "SUM(Convert(decimal(18,2),ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))) b14,"

        strSQTemp1 = strSQTemp1 + "Convert(decimal(18,2),(SUM(ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =1 AND "
        strSQTemp1 = strSQTemp1 + "ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0))-SUM(ISNULL((CASE WHEN  INNERFEETYPE = 2  AND SVCACCOUNT.CREDITDEBITTYPE =0 AND ACCOUNTTYPE<>3 AND ACCOUNTTYPE<>4  THEN (CASE  WHEN SVCACCOUNT.EXCHANGERATE >0 THEN SVCACCOUNT.EXCHANGERATE ELSE 1 END)*SVCACCOUNT.TOTALFEEAMOUNT ELSE 0 END),0)))) b15,"

        strSQTemp1 = strSQTemp1 + "Sum(Convert(decimal(18,0),SVCHBILL.PREQTY)) b16,Sum(Convert(decimal(18,2),SVCHBILL.PREWT)) b17,Sum(Convert(decimal(18,3),SVCHBILL.PREVOL)) b18,sum(Convert(decimal(18,2),SVCHBILL.PREFEEWEIGHTCOUNT)) b19,DBO.FUN_FMSGETEQUALTOCOUNT(SVCHBILL.HBILLID) b20,( case  when SvcHBill.MAKINGDATE >'1900-01-01 00:00:00.000' then CONVERT(varchar(100),SvcHBill.MAKINGDATE,120) else '' end) b21,(CASE WHEN SVCHBILL.IMEXTYPE =0 THEN (case when SVCHBILL.ETDDATE ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETDDATE,120) end) ELSE (case when SVCHBILL.ETADate ='1900-01-01 00:00:00.000' then '' else CONVERT(varchar(100),SVCHBILL.ETADate,120) end) END ) b22,ltrim(SvcOrderBill.AirCarrierCode)+LTRIM(SvcOrderBill.DRCode) b23,Costcenter.ProfitCenterNameC,isnull(HBLSalesNo.EmployeeNameC,'') namec,ISNULL(CONVERT(varchar(10),SvcAccount.LockFeeDate,120),'1900-01-01')"

        strSQTemp1 = strSQTemp1 + ",0 bn FROM SVCACCOUNT LEFT JOIN SVCHBILL  ON SVCACCOUNT.HBILLID =SVCHBILL.HBILLID LEFT JOIN SVCORDERCUSTOMER ON SVCHBILL.ORDERCUSTOMERID =SVCORDERCUSTOMER.ORDERCUSTOMERID "
        ' CUSTOMEROBJECT is the fee object here and CUSTOMEROBJECTs is the order customer, so b3
        ' and strComCond follow the fee object's profit center, while b4 is the customer name.
        strSQTemp1 = strSQTemp1 + "    LEFT JOIN MTOBJECT AS CUSTOMEROBJECT ON SvcAccount.FeeObjectNo = CUSTOMEROBJECT.OBJECTNO"
        strSQTemp1 = strSQTemp1 + "    LEFT JOIN MTOBJECT AS CUSTOMEROBJECTs ON SVCORDERCUSTOMER.CustomerNo = CUSTOMEROBJECTs.OBJECTNO"
        strSQTemp1 = strSQTemp1 + "     LEFT JOIN MTSECTION AS OPSESSIONNO ON SVCHBILL.OPSESSIONNO = OPSESSIONNO.SECTIONNO  "
        strSQTemp1 = strSQTemp1 + "     LEFT JOIN MTProfitCenter AS mtcenter ON CUSTOMEROBJECT.profitCenterNo = mtcenter.ProfitCenterNo  "
        strSQTemp1 = strSQTemp1 + "     LEFT JOIN MTSECTION AS SECTIONNO ON SVCHBILL.SECTIONNO = SECTIONNO.SECTIONNO  LEFT JOIN MTDEPARTMENT AS OPDEPNO ON SVCHBILL.OPDEPNO = OPDEPNO.DEPARTMENTNO  "
        strSQTemp1 = strSQTemp1 + "     LEFT JOIN SVCORDERSEA ON SVCHBILL.ORDERSEAID =SVCORDERSEA.ORDERSEAID  left join MTProfitCenter as Costcenter ON SvcAccount.Costcenter=Costcenter.ProfitCenterNo"
        strSQTemp1 = strSQTemp1 + "    left join svcorderbill on svchbill.orderbillID=svcorderbill.orderbillID LEFT join  OMSLSOrder on SvcHBill.OMSLSOrderID=OMSLSOrder.OMSLSOrderID   left join MTEmployee as HBLSalesNo on SvcHBill.HBLSalesNo=HBLSalesNo.EmployeeNo"
        ' Only INNERFEETYPE 2 credit rows qualify, so the debit columns b8, b10, b12 and b14 sum
        ' to 0 and b15 carries only the credit side.
        strSQTemp1 = strSQTemp1 + "    WHERE SVCHBILL.HBILLID > 0 And SVCHBILL.DELETEFLAG <> 1 And SVCACCOUNT.INNERFEETYPE = 2 And SVCACCOUNT.ACCOUNTTYPE <> 4 And SvcAccount.CreditDebitType = 1  and mtcenter.ProfitCenterNameC is not null and CUSTOMEROBJECTs.OBJECTNAMEC is not null  " & str1 & strComCond
        strSQTemp1 = strSQTemp1 + " and (svchbill.OPSessionNo='025' or svcaccount.Costcenter<>'044') "
        strSQTemp1 = strSQTemp1 + "     GROUP BY Costcenter.ProfitCenterNameC,SVCHBILL.MasterCode,SVCHBILL.AirSeaType,SVCHBILL.ImExType,CUSTOMEROBJECTs.OBJECTNAMEC,mtcenter.ProfitCenterNameC,OPSESSIONNO.SECTIONNAMEC,OPDEPNO.DEPARTMENTNAMEC,SVCHBILL.HBillID,SVCHBILL.MakingDate,SVCHBILL.ETDDate,SVCHBILL.ETADate,svcorderbill.AirCarrierCode,svcorderbill.DRCode,OMSLSOrder.CustomerCode,SVCHBILL.BLCode,OMSLSOrder.POSONo,CONVERT(varchar(10),SvcAccount.LockFeeDate,120),HBLSalesNo.EmployeeNameC "

        ' objTable1 is loaded first and later changed in place: its bn column is set to 1 as rows
        ' are merged into the result.
        Dim objTable1 As DataTable = G_objService.DB_ExecSelectSQLTable(strSQTemp1, False)

        Table = G_objService.DB_ExecSelectSQLTable(strSQTemp, False)
        Dim strdt As DataTable
        ' Clone copies only the first query's schema, so the column names MAs and
        ' ProfitCenterNameC used by the final sort and filter come from it. Assigned strings are
        ' converted to each column's type.
        strdt = Table.Clone()
        For i = 0 To Table.Rows.Count - 1
            ' Rows match on MAs only and skip internal rows already merged. The query is deferred,
            ' so Count and each First re-run it; all return the same row because bn changes only
            ' after the copy.
            Dim matchedRows = From o In objTable1.AsEnumerable Where o.Item(0) = Table.Rows(i).Item(0) AndAlso o("bn") = 0 Select o

            If matchedRows.Count > 0 Then
                Dim firstRow = matchedRows.First
                Dim rw As DataRow
                rw = strdt.NewRow

                rw(0) = Table.Rows(i).Item(0).ToString
                rw(1) = Table.Rows(i).Item(1).ToString
                rw(2) = Table.Rows(i).Item(2).ToString
                rw(3) = Table.Rows(i).Item(3).ToString
                rw(4) = Table.Rows(i).Item(4).ToString
                rw(5) = Table.Rows(i).Item(5).ToString
                rw(6) = Table.Rows(i).Item(6).ToString
                ' Columns 7–15 subtract the matching internal credits from the external amounts.
                ' Example: an a12 (index 13) of 500 with a b13 of 120 stores 380, and the 120
                ' reappears as its own positive row in the loop over objTable1.
                rw(7) = Val(Table.Rows(i).Item(7).ToString) - Val(matchedRows.First.Item("b7"))
                rw(8) = Val(Table.Rows(i).Item(8).ToString) - Val(matchedRows.First.Item("b8"))
                rw(9) = Val(Table.Rows(i).Item(9).ToString) - Val(matchedRows.First.Item("b9"))
                rw(10) = Val(Table.Rows(i).Item(10).ToString) - Val(matchedRows.First.Item("b10"))
                rw(11) = Val(Table.Rows(i).Item(11).ToString) - Val(matchedRows.First.Item("b11"))
                rw(12) = Val(Table.Rows(i).Item(12).ToString) - Val(matchedRows.First.Item("b12"))
                rw(13) = Val(Table.Rows(i).Item(13).ToString) - Val(matchedRows.First.Item("b13"))
                rw(14) = Val(Table.Rows(i).Item(14).ToString) - Val(matchedRows.First.Item("b14"))
                rw(15) = CDbl(Table.Rows(i).Item(15).ToString) - Val(matchedRows.First.Item("b15"))
                rw(16) = Table.Rows(i).Item(16).ToString
                rw(17) = Table.Rows(i).Item(17).ToString
                rw(18) = Table.Rows(i).Item(18).ToString
                rw(19) = Table.Rows(i).Item(19).ToString
                rw(20) = Table.Rows(i).Item(20).ToString
                rw(21) = Table.Rows(i).Item(21).ToString
                rw(22) = Table.Rows(i).Item(22).ToString
                rw(23) = Table.Rows(i).Item(23).ToString
                rw(24) = Table.Rows(i).Item(24).ToString
                rw(25) = Table.Rows(i).Item(25).ToString
                rw(26) = Table.Rows(i).Item(26).ToString
                strdt.Rows.Add(rw)
                ' Marking the row as merged means each internal row is subtracted from at most one
                ' external row. A second house-bill row with the same MAs is copied unchanged
                ' unless another unmerged internal row exists.
                firstRow("bn") = 1
            Else
                ' With no internal counterpart, the external row is copied as it is.
                Dim rw1 As DataRow
                rw1 = strdt.NewRow
                rw1(0) = Table.Rows(i).Item(0).ToString
                rw1(1) = Table.Rows(i).Item(1).ToString
                rw1(2) = Table.Rows(i).Item(2).ToString
                rw1(3) = Table.Rows(i).Item(3).ToString
                rw1(4) = Table.Rows(i).Item(4).ToString
                rw1(5) = Table.Rows(i).Item(5).ToString
                rw1(6) = Table.Rows(i).Item(6).ToString
                rw1(7) = Table.Rows(i).Item(7).ToString
                rw1(8) = Table.Rows(i).Item(8).ToString
                rw1(9) = Table.Rows(i).Item(9).ToString
                rw1(10) = Table.Rows(i).Item(10).ToString
                rw1(11) = Table.Rows(i).Item(11).ToString
                rw1(12) = Table.Rows(i).Item(12).ToString
                rw1(13) = Table.Rows(i).Item(13).ToString
                rw1(14) = Table.Rows(i).Item(14).ToString
                rw1(15) = Table.Rows(i).Item(15).ToString
                rw1(16) = Table.Rows(i).Item(16).ToString
                rw1(17) = Table.Rows(i).Item(17).ToString
                rw1(18) = Table.Rows(i).Item(18).ToString
                rw1(19) = Table.Rows(i).Item(19).ToString
                rw1(20) = Table.Rows(i).Item(20).ToString
                rw1(21) = Table.Rows(i).Item(21).ToString
                rw1(22) = Table.Rows(i).Item(22).ToString
                rw1(23) = Table.Rows(i).Item(23).ToString
                rw1(24) = Table.Rows(i).Item(24).ToString
                rw1(25) = Table.Rows(i).Item(25).ToString
                rw1(26) = Table.Rows(i).Item(26).ToString
                strdt.Rows.Add(rw1)
            End If
        Next

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''通加开始
        For Each a1dr As DataRow In objTable1.Rows
            ' Unmerged internal rows produce a pair that nets to zero: rw1 with negated amounts
            ' and rw2 with positive ones. Example: a b13 of 80 for a master bill absent from the
            ' first query adds rows with -80 and +80 in column 13.
            If a1dr("bn") = 0 Then
                Dim rw1 As DataRow
                rw1 = strdt.NewRow
                rw1(0) = a1dr(0)
                rw1(1) = a1dr(1)
                rw1(2) = a1dr(2)
                rw1(3) = a1dr(3)
                ' Positions shift back by one because of b3: customer name b4 goes to column 4,
                ' section to 5 and department to 6.
                rw1(4) = a1dr(5)
                rw1(5) = a1dr(6)
                rw1(6) = a1dr(7)
                rw1(7) = 0 - a1dr(8)
                rw1(8) = 0 - a1dr(9)
                rw1(9) = 0 - a1dr(10)
                rw1(10) = 0 - a1dr(11)
                rw1(11) = 0 - a1dr(12)
                rw1(12) = 0 - a1dr(13)
                rw1(13) = 0 - a1dr(14)
                rw1(14) = 0 - a1dr(15)
                rw1(15) = 0 - a1dr(16)
                ' Besides the amounts, quantity b16 is negated as well, while the weight, volume
                ' and other figures that follow are copied unchanged.
                rw1(16) = 0 - a1dr(17)
                rw1(17) = a1dr(18)
                rw1(18) = a1dr(19)
                rw1(19) = a1dr(20)
                rw1(20) = a1dr(21)
                rw1(21) = a1dr(22)
                rw1(22) = a1dr(23)
                rw1(23) = a1dr(24)
                ' rw1 is filed under the fee object's profit center (b3) in the ProfitCenterNameC
                ' column, so the negative side lands on that center.
                rw1(24) = a1dr(4)
                rw1(25) = a1dr(26)
                rw1(26) = a1dr(27)
                strdt.Rows.Add(rw1)

                ' rw2 and rw3 put b3 in the customer-name column and file the positive amounts
                ' under the account's cost-center name (index 25). The credit thus moves from the
                ' fee object's center to the account's.
                Dim rw2 As DataRow
                rw2 = strdt.NewRow
                rw2(0) = a1dr(0)
                rw2(1) = a1dr(1)
                rw2(2) = a1dr(2)
                rw2(3) = a1dr(3)
                rw2(4) = a1dr(4)
                rw2(5) = a1dr(6)
                rw2(6) = a1dr(7)
                rw2(7) = a1dr(8)
                rw2(8) = a1dr(9)
                rw2(9) = a1dr(10)
                rw2(10) = a1dr(11)
                rw2(11) = a1dr(12)
                rw2(12) = a1dr(13)
                rw2(13) = a1dr(14)
                rw2(14) = a1dr(15)
                rw2(15) = a1dr(16)
                rw2(16) = a1dr(17)
                rw2(17) = a1dr(18)
                rw2(18) = a1dr(19)
                rw2(19) = a1dr(20)
                rw2(20) = a1dr(21)
                rw2(21) = a1dr(22)
                rw2(22) = a1dr(23)
                rw2(23) = a1dr(24)
                rw2(24) = a1dr(25)
                rw2(25) = a1dr(26)
                rw2(26) = a1dr(27)
                strdt.Rows.Add(rw2)
            Else
                ' For merged rows the negative side was already subtracted from the external row,
                ' so only the positive row is added.
                Dim rw3 As DataRow
                rw3 = strdt.NewRow
                rw3(0) = a1dr(0)
                rw3(1) = a1dr(1)
                rw3(2) = a1dr(2)
                rw3(3) = a1dr(3)
                rw3(4) = a1dr(4)
                rw3(5) = a1dr(6)
                rw3(6) = a1dr(7)
                rw3(7) = a1dr(8)
                rw3(8) = a1dr(9)
                rw3(9) = a1dr(10)
                rw3(10) = a1dr(11)
                rw3(11) = a1dr(12)
                rw3(12) = a1dr(13)
                rw3(13) = a1dr(14)
                rw3(14) = a1dr(15)
                rw3(15) = a1dr(16)
                rw3(16) = a1dr(17)
                rw3(17) = a1dr(18)
                rw3(18) = a1dr(19)
                rw3(19) = a1dr(20)
                rw3(20) = a1dr(21)
                rw3(21) = a1dr(22)
                rw3(22) = a1dr(23)
                rw3(23) = a1dr(24)
                rw3(24) = a1dr(25)
                rw3(25) = a1dr(26)
                rw3(26) = a1dr(27)
                strdt.Rows.Add(rw3)

            End If
        Next


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''通加截至


        If strsql1 = "" Then


        Else

            ' Order-bill rows come from two queries, for SvcAccount INNERTYPE 200 and then 100,
            ' that are otherwise identical, with strsql1 appended after the fixed conditions.
            ' Their columns are laid out by position to fit strdt: ORDERBILLCODE goes in MAs, and
            ' constants or empty strings fill places with no value.
            Dim strSQLTemp2 As String
            strSQLTemp2 = " SELECT SVCORDERBILL.ORDERBILLCODE,1,'','',CUSTOMEROBJECT.OBJECTNAMEC,'',ODRDEPARTMENT.DEPARTMENTNAMEC,"
            ' Columns 7–12 are credit/debit pairs for CURRENCYTYPE 3, 1 and 0. Other rows give
            ' null inside the SUM, and isnull turns an all-null group into 0.
            strSQLTemp2 = strSQLTemp2 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 3 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp2 = strSQLTemp2 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 3 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp2 = strSQLTemp2 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 1 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp2 = strSQLTemp2 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 1 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp2 = strSQLTemp2 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp2 = strSQLTemp2 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            ' Columns 13 and 14, which hold rate-converted totals in the main query, repeat the
            ' CURRENCYTYPE 0 credit and debit sums here with no exchange rate applied. Column 15
            ' is their difference.
            strSQLTemp2 = strSQLTemp2 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp2 = strSQLTemp2 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp2 = strSQLTemp2 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0)-isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"

            ' Quantity, weight and volume come from SVCORDERQUANTITY, and columns 19 and 20 are 0.
            ' The raw MAKINGDATE and LOCKFEEDATE go unformatted into columns 21 and 26.
            strSQLTemp2 = strSQLTemp2 & " SVCORDERQUANTITY.QUANTITYCOUNT,SVCORDERQUANTITY.WEIGHTCOUNT,SVCORDERQUANTITY.VOLUMNCOUNT,0,0,SVCORDERBILL.MAKINGDATE,'','',COSTCENTER.PROFITCENTERNAMEC,'',SVCACCOUNT.LOCKFEEDATE "
            strSQLTemp2 = strSQLTemp2 & " FROM SVCACCOUNT,SvcOrderFee,SVCORDERBILL,MTOBJECT AS CUSTOMEROBJECT,MTDEPARTMENT AS ODRDEPARTMENT,SVCORDERQUANTITY,MTPROFITCENTER AS COSTCENTER,SvcOrderCustomer "
            ' *= is the older T-SQL left-outer-join operator, so order bills with no customer
            ' object, department or cost center are kept with null names, unlike in the house-bill
            ' query.
            strSQLTemp2 = strSQLTemp2 & " WHERE  SVCORDERCUSTOMER.CUSTOMERNO *= CUSTOMEROBJECT.OBJECTNO AND SVCORDERBILL.DEPARTMENTNO *= ODRDEPARTMENT.DEPARTMENTNO"
            strSQLTemp2 = strSQLTemp2 & "  AND SVCACCOUNT.COSTCENTER *= COSTCENTER.PROFITCENTERNO and svcorderfee.AccountID=SvcAccount.AccountID  AND SvcOrderFee .ORDERBILLID=SVCORDERBILL.ORDERBILLID "
            strSQLTemp2 = strSQLTemp2 & "   AND SVCACCOUNT.ACCOUNTID>0 and svcorderbill.OrderQuantityID=SvcOrderQuantity.OrderQuantityID"
            strSQLTemp2 = strSQLTemp2 & " AND SVCORDERBILL.ORDERCUSTOMERID=SVCORDERCUSTOMER.ORDERCUSTOMERID AND SVCACCOUNT.INNERTYPE=200  " & strsql1
            strSQLTemp2 = strSQLTemp2 & " group by SVCORDERBILL.ORDERBILLCODE,CUSTOMEROBJECT.OBJECTNAMEC,ODRDEPARTMENT.DEPARTMENTNAMEC,"
            strSQLTemp2 = strSQLTemp2 & " SVCORDERQUANTITY.QUANTITYCOUNT,SVCORDERQUANTITY.WEIGHTCOUNT,SVCORDERQUANTITY.VOLUMNCOUNT,SVCORDERQUANTITY.FEEWEIGHTCOUNT,"
            strSQLTemp2 = strSQLTemp2 & " SVCORDERBILL.MAKINGDATE,COSTCENTER.PROFITCENTERNAMEC,SVCACCOUNT.LOCKFEEDATE"
            ' Rows arrive ordered by code, but the final sort on MAs reorders the whole table
            ' anyway.
            strSQLTemp2 = strSQLTemp2 & " order by OrderBillCode "

            Dim objTable As DataTable = G_objService.DB_ExecSelectSQLTable(strSQLTemp2, False)


            ' Positional copy: each of the 27 result columns goes to the same index in strdt.
            For Each dr As DataRow In objTable.Rows

                Dim rw As DataRow
                rw = strdt.NewRow
                rw(0) = dr(0)
                rw(1) = dr(1)
                rw(2) = dr(2)
                rw(3) = dr(3)
                rw(4) = dr(4)
                rw(5) = dr(5)
                rw(6) = dr(6)
                rw(7) = dr(7)
                rw(8) = dr(8)
                rw(9) = dr(9)
                rw(10) = dr(10)
                rw(11) = dr(11)
                rw(12) = dr(12)
                rw(13) = dr(13)
                rw(14) = dr(14)
                rw(15) = dr(15)
                rw(16) = dr(16)
                rw(17) = dr(17)
                rw(18) = dr(18)
                rw(19) = dr(19)
                rw(20) = dr(20)
                rw(21) = dr(21)
                rw(22) = dr(22)
                rw(23) = dr(23)
                rw(24) = dr(24)
                rw(25) = dr(25)
                rw(26) = dr(26)

                strdt.Rows.Add(rw)

            Next

            Dim strSQLTemp3 As String
            strSQLTemp3 = " SELECT SVCORDERBILL.ORDERBILLCODE,1,'','',CUSTOMEROBJECT.OBJECTNAMEC,'',ODRDEPARTMENT.DEPARTMENTNAMEC,"
            strSQLTemp3 = strSQLTemp3 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 3 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp3 = strSQLTemp3 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 3 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp3 = strSQLTemp3 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 1 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp3 = strSQLTemp3 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 1 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp3 = strSQLTemp3 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp3 = strSQLTemp3 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp3 = strSQLTemp3 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp3 = strSQLTemp3 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"
            strSQLTemp3 = strSQLTemp3 & " isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 1 THEN SvcAccount.TOTALFEEAMOUNT END END),0)-isnull(sum(CASE SvcAccount.CURRENCYTYPE WHEN 0 THEN CASE SvcAccount.CREDITDEBITTYPE WHEN 0 THEN SvcAccount.TOTALFEEAMOUNT END END),0),"

            strSQLTemp3 = strSQLTemp3 & " SVCORDERQUANTITY.QUANTITYCOUNT,SVCORDERQUANTITY.WEIGHTCOUNT,SVCORDERQUANTITY.VOLUMNCOUNT,0,0,SVCORDERBILL.MAKINGDATE,'','',COSTCENTER.PROFITCENTERNAMEC,'',SVCACCOUNT.LOCKFEEDATE "
            strSQLTemp3 = strSQLTemp3 & " FROM SVCACCOUNT,SvcOrderFee,SVCORDERBILL,MTOBJECT AS CUSTOMEROBJECT,MTDEPARTMENT AS ODRDEPARTMENT,SVCORDERQUANTITY,MTPROFITCENTER AS COSTCENTER,SvcOrderCustomer "
            strSQLTemp3 = strSQLTemp3 & " WHERE  SVCORDERCUSTOMER.CUSTOMERNO *= CUSTOMEROBJECT.OBJECTNO AND SVCORDERBILL.DEPARTMENTNO *= ODRDEPARTMENT.DEPARTMENTNO"
            strSQLTemp3 = strSQLTemp3 & "  AND SVCACCOUNT.COSTCENTER *= COSTCENTER.PROFITCENTERNO and svcorderfee.AccountID=SvcAccount.AccountID  AND SvcOrderFee .ORDERBILLID=SVCORDERBILL.ORDERBILLID "
            strSQLTemp3 = strSQLTemp3 & "   AND SVCACCOUNT.ACCOUNTID>0 and svcorderbill.OrderQuantityID=SvcOrderQuantity.OrderQuantityID"
            ' Same query as above apart from INNERTYPE 100; its rows are appended after the
            ' INNERTYPE 200 rows.
            strSQLTemp3 = strSQLTemp3 & " AND SVCORDERBILL.ORDERCUSTOMERID=SVCORDERCUSTOMER.ORDERCUSTOMERID AND SVCACCOUNT.INNERTYPE in (100)  " & strsql1
            strSQLTemp3 = strSQLTemp3 & " group by SVCORDERBILL.ORDERBILLCODE,CUSTOMEROBJECT.OBJECTNAMEC,ODRDEPARTMENT.DEPARTMENTNAMEC,"
            strSQLTemp3 = strSQLTemp3 & " SVCORDERQUANTITY.QUANTITYCOUNT,SVCORDERQUANTITY.WEIGHTCOUNT,SVCORDERQUANTITY.VOLUMNCOUNT,SVCORDERQUANTITY.FEEWEIGHTCOUNT,"
            strSQLTemp3 = strSQLTemp3 & " SVCORDERBILL.MAKINGDATE,COSTCENTER.PROFITCENTERNAMEC,SVCACCOUNT.LOCKFEEDATE"
            strSQLTemp3 = strSQLTemp3 & " order by OrderBillCode "

            Dim objTable3 As DataTable = G_objService.DB_ExecSelectSQLTable(strSQLTemp3, False)

            For Each dr0 As DataRow In objTable3.Rows

                Dim rw0 As DataRow
                rw0 = strdt.NewRow

                '通加

                rw0(0) = dr0(0)
                rw0(1) = dr0(1)
                rw0(2) = dr0(2)
                rw0(3) = dr0(3)
                rw0(4) = dr0(4)
                rw0(5) = dr0(5)
                rw0(6) = dr0(6)
                rw0(7) = dr0(7)
                rw0(8) = dr0(8)
                rw0(9) = dr0(9)
                rw0(10) = dr0(10)
                rw0(11) = dr0(11)
                rw0(12) = dr0(12)
                rw0(13) = dr0(13)
                rw0(14) = dr0(14)
                rw0(15) = dr0(15)
                rw0(16) = dr0(16)
                rw0(17) = dr0(17)
                rw0(18) = dr0(18)
                rw0(19) = dr0(19)
                rw0(20) = dr0(20)
                rw0(21) = dr0(21)
                rw0(22) = dr0(22)
                rw0(23) = dr0(23)
                rw0(24) = dr0(24)
                rw0(25) = dr0(25)
                rw0(26) = dr0(26)

                strdt.Rows.Add(rw0)


            Next

        End If
        ' Sorting on MAs interleaves house-bill, internal-fee and order-bill rows by their code,
        ' and ToTable materialises the sorted order into a new table.
        strdt.DefaultView.Sort = "MAs"
        strdt = strdt.DefaultView.ToTable

        If str2 <> "" Then

            ' str2 still holds its quote characters (for example "'012'"), so it serves directly
            ' as the SQL literal. Only the first name returned is used, and no match leaves the
            ' table unfiltered.
            Dim sql As String = "select  ProfitCenterNameC from  MTProfitCenter where ProfitCenterNo=" + str2
            Dim dt1 As DataTable = G_objService.DB_ExecSelectSQLTable(sql, False)
            If dt1.Rows.Count > 0 Then
                ' The filter is a substring match on ProfitCenterNameC: a center named "North"
                ' also keeps rows of "North East". Rows with no profit-center name drop out.
                strdt.DefaultView.RowFilter = "ProfitCenterNameC  like'%" + Trim(dt1.Rows(0)(0).ToString()) + "%'"
                strdt = strdt.DefaultView.ToTable()
            End If
        End If

        GetGroupprofitCenterNew = strdt

    End Function
End Class
