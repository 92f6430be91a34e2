' Maps one row of the SvcInvoiceSupplierTB table to an object and tracks whether it is new, loaded
' or edited, so that SaveToDB knows whether to insert or update. LoadFromDB reads a row by
' SupInvoiceID through LoadDataFromDB and marks the object loaded. Most property setters then move
' it to edited through ChangeObjStatus, and SaveToDB runs the SQL from GetInsertSQL or
' GetUpdateSQL and returns the object to loaded. Every database call goes through G_objService,
' which SetService fills with a connected service. Failures return False and extend ErrorMessage
' rather than throwing.
Imports AWSysBase.SysConst
Public Class SvcInvoiceSupplierTB
    Inherits AWSysBase.SysBaseCargo

    ''' <summary>
    ''' Drives SaveToDB: EnmNew inserts, EnmEdited updates and EnmLoaded writes nothing, while any
    ''' other value, including EnmNull, is refused.
    ''' </summary>
    Private lObjStatus As SysObjStatusConstants         '============对象所处状态
    ''' <summary>
    ''' Failure paths append to this rather than replace it, so text from earlier calls stays in
    ''' front until a caller resets ErrorMessage.
    ''' </summary>
    Private strErrorMsg As String                       '=============函数返回时的出错提示

    ''' <summary>
    ''' SupInvoiceID is the key. A value of -1 means no stored row, and LoadFromDB, CopyFromDB and
    ''' Delete fall back to this field when no key is passed.
    ''' </summary>
    Private lSupInvoiceID As Integer                    '[SupInvoiceID](Key,Int)
    Private strSupInvoiceCode As String                 '[SupInvoiceCode](Key,NVARCHAR(50))
    Private strAccountCode As String                    '[AccountCode](Key,NVARCHAR(50))
    Private strCheckCode As String                      '[CheckCode](Key,NVARCHAR(50))
    Private strInvoiceType As String                    '[InvoiceType](Key,NVARCHAR(50))
    Private dtInvoiceDate As Date                       '[InvoiceDate](Key,Datetime)
    Private lInvoiceDeduResult As Integer               '[InvoiceDeduResult](Key,Int)
    Private strSalesTaxNo As String                     '[SalesTaxNo](Key,NVARCHAR(50))
    Private strSalesName As String                      '[SalesName](Key,NVARCHAR(50))
    Private strSalesBank As String                      '[SalesBank](Key,NVARCHAR(50))
    Private strSalesAddress As String                   '[SalesAddress](Key,NVARCHAR(50))
    Private strTaxRate As String                        '[TaxRate](Key,NVARCHAR(50))
    Private dAmountTax As Double                        '[AmountTax](Key,Float)
    Private dTotalTax As Double                         '[TotalTax](Key,Float)
    Private dTotalAmount As Double                      '[TotalAmount](Key,Float)
    Private strRemarks As String                        '[Remarks](Key,NVARCHAR(50))
    Private lState As Integer                           '[State](Key,Int)
    Private lSigninStatus As Integer                    '[SigninStatus](Key,Int)
    Private strOther1 As String                         '[Other1](Key,NVARCHAR(50))
    Private strOther2 As String                         '[Other2](Key,NVARCHAR(50))

    '------------------------------------------------------------------------
    '函数名: Sub New()
    '入口参数:
    '功能:	实例化一个新对象
    '出口参数:
    '返回值:
    '调用:
    '------------------------------------------------------------------------
    Sub New()
        ' Every object starts cleared, with status EnmNull and SupInvoiceID -1, so a caller must
        ' set ObjStatus to EnmNew before SaveToDB will insert it.
        SetDefaultNew()
    End Sub

    '------------------------------------------------------------------------
    '函数名: Function SetService(objSvc As SysServer) As Boolean
    '入口参数:	SvcDB对象
    '功能:	将数据库联接赋于对象内部
    '出口参数:
    '返回值:	True/False
    '调用:
    '------------------------------------------------------------------------
    Public Function SetService(ByVal objSvc As AWSysBase.SysServer) As Boolean
        ' The service is kept only when it reports a live connection; otherwise the earlier
        ' G_objService stays in place and False is returned.
        If objSvc.DB_IsConnect() Then
            G_objService = objSvc
            Return True
        End If
        Return False
    End Function

    '------------------------------------------------------------------------
    Public Property ObjStatus() As AWSysBase.SysConst.SysObjStatusConstants
        '出口参数:	对象所处状态
        '功能:	返回对象所处状态
        Get
            Return lObjStatus
        End Get
        Set(ByVal value As AWSysBase.SysConst.SysObjStatusConstants)
            ' Assigning the status directly bypasses ChangeObjStatus, which is how a caller marks
            ' a cleared object EnmNew so it can be inserted.
            If lObjStatus <> value Then lObjStatus = value
        End Set
    End Property

    Public Property ErrorMessage() As String
        '出口参数:	返回查询函数返回的出错提示字串
        Get
            Return strErrorMsg
        End Get
        Set(ByVal value As String)
            strErrorMsg = value
        End Set
    End Property


    '添加getset属性
    Public Property SupInvoiceID() As Integer
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return lSupInvoiceID
        End Get
        Set(ByVal value As Integer)
            ' Unlike most setters, this one does not call ChangeObjStatus, so a new ID on a loaded
            ' object does not mark it for update, yet GetUpdateSQL uses this field in its Where
            ' clause.
            lSupInvoiceID = value
        End Set
    End Property

    Public Property SupInvoiceCode() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strSupInvoiceCode
        End Get
        Set(ByVal value As String)
            ' Only a real change calls ChangeObjStatus, so writing the same value back keeps a
            ' loaded object in EnmLoaded and SaveToDB writes nothing.
            If strSupInvoiceCode <> value Then
                strSupInvoiceCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property AccountCode() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strAccountCode
        End Get
        Set(ByVal value As String)
            If strAccountCode <> value Then
                strAccountCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property CheckCode() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strCheckCode
        End Get
        Set(ByVal value As String)
            If strCheckCode <> value Then
                strCheckCode = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property InvoiceType() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strInvoiceType
        End Get
        Set(ByVal value As String)
            If strInvoiceType <> value Then
                strInvoiceType = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property InvoiceDate() As Date
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return dtInvoiceDate
        End Get
        Set(ByVal value As Date)
            If dtInvoiceDate <> value Then
                dtInvoiceDate = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property InvoiceDeduResult() As Integer
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return lInvoiceDeduResult
        End Get
        Set(ByVal value As Integer)
            ' Like State and SigninStatus, this setter skips ChangeObjStatus. A change to any of
            ' these three alone leaves a loaded object EnmLoaded, so SaveToDB does not send it.
            lInvoiceDeduResult = value
        End Set
    End Property

    Public Property SalesTaxNo() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strSalesTaxNo
        End Get
        Set(ByVal value As String)
            If strSalesTaxNo <> value Then
                strSalesTaxNo = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property SalesName() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strSalesName
        End Get
        Set(ByVal value As String)
            If strSalesName <> value Then
                strSalesName = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property SalesBank() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strSalesBank
        End Get
        Set(ByVal value As String)
            If strSalesBank <> value Then
                strSalesBank = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property SalesAddress() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strSalesAddress
        End Get
        Set(ByVal value As String)
            If strSalesAddress <> value Then
                strSalesAddress = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property TaxRate() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strTaxRate
        End Get
        Set(ByVal value As String)
            If strTaxRate <> value Then
                strTaxRate = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property AmountTax() As Double
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return dAmountTax
        End Get
        Set(ByVal value As Double)
            If dAmountTax <> value Then
                dAmountTax = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property TotalTax() As Double
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return dTotalTax
        End Get
        Set(ByVal value As Double)
            If dTotalTax <> value Then
                dTotalTax = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property TotalAmount() As Double
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return dTotalAmount
        End Get
        Set(ByVal value As Double)
            If dTotalAmount <> value Then
                dTotalAmount = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property Remarks() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strRemarks
        End Get
        Set(ByVal value As String)
            If strRemarks <> value Then
                strRemarks = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property State() As Integer
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return lState
        End Get
        Set(ByVal value As Integer)
            lState = value
        End Set
    End Property

    Public Property SigninStatus() As Integer
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return lSigninStatus
        End Get
        Set(ByVal value As Integer)
            ' UpdateSupInvoiceAccountCode sets SigninStatus to 1 directly in the table, not
            ' through this field, so a loaded object keeps its old value until reloaded.
            lSigninStatus = value
        End Set
    End Property

    Public Property Other1() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strOther1
        End Get
        Set(ByVal value As String)
            If strOther1 <> value Then
                strOther1 = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    Public Property Other2() As String
        '出口参数:	Key 属性值
        '功能:	返回和设置Key属性值
        Get
            Return strOther2
        End Get
        Set(ByVal value As String)
            If strOther2 <> value Then
                strOther2 = value
                ChangeObjStatus()
            End If
        End Set
    End Property

    '------------------------------------------------------------------------
    '函数名: Function LoadFromDB(follow Key Value) As Boolean
    '入口参数:	Key 属性值;不输入的话，为当前值;
    '功能:	提取指定数据，将信息置于当前对象中
    '出口参数:
    '返回值:	True/False
    '调用:
    '------------------------------------------------------------------------
    Public Function LoadFromDB(Optional ByVal lKey As Integer = -1) As Boolean
        Dim bRet As Boolean

        '------------------Load Data From DB
        On Error GoTo LErr0
        ' The default of -1 means reuse the current ID. After ClearData that is also -1, so the
        ' second check returns False without setting any message.
        If lKey < 0 Then lKey = lSupInvoiceID
        If lKey < 0 Then Return False
        bRet = False

        If G_objService.DB_IsConnect() Then                 '数据库已联通
            If LoadDataFromDB(lKey) Then                                '正确载入
                ' The ID is set only after a successful read, and lObjStatus becomes EnmLoaded
                ' below, so later setter changes turn the object into EnmEdited.
                lSupInvoiceID = lKey
                bRet = True
            Else
                ' A missing row jumps to the error path, which clears the whole object, so a
                ' failed load never leaves the previous record's values in place.
                GoTo LErr0
            End If
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo LErr0
        End If

        lObjStatus = SysObjStatusConstants.EnmLoaded
        Return bRet
' Reached from each failure above and from any runtime error through On Error. ClearData resets
' the status to EnmNull and the ID to -1 before the message is extended.
LErr0:
        '------------------Error deal
        ClearData()
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    '------------------------------------------------------------------------
    '函数名: Function CopyFromDB(follow Key Value) As Boolean
    '入口参数:	Key 属性值;不输入的话，为当前值;
    '功能:	提取指定数据，将信息置于当前对象中
    '出口参数:
    '返回值:	True/False
    '调用:
    '------------------------------------------------------------------------
    Public Function CopyFromDB(Optional ByVal lKey As Integer = -1) As Boolean

        '------------------Load Data From DB
        If lKey < 0 Then lKey = lSupInvoiceID
        If lKey < 0 Then
            Return False
        End If

        ' This shortcut applies when the record is already loaded: there is no second read, and
        ' only the status flips to EnmNew. The ID is left as it was, which does not matter because
        ' GetInsertSQL omits SupInvoiceID and SaveToDB replaces it with the new one.
        If lKey = lSupInvoiceID And lObjStatus = SysObjStatusConstants.EnmLoaded Then
            lObjStatus = SysObjStatusConstants.EnmNew
            Return True
        End If

        ' Otherwise the row is read fresh and then detached from its ID, so the next SaveToDB
        ' inserts a copy instead of updating the source row.
        If LoadFromDB(lKey) Then
            lSupInvoiceID = -1       '作为一个新记录保存
            lObjStatus = SysObjStatusConstants.EnmNew
            Return True
        Else
            Return False
        End If
    End Function
    '------------------------------------------------------------------------
    '函数名: Function SaveToDB() As Boolean
    '入口参数:
    '功能:	保存数据。若是新数据，则插入新数据；
    '		;若是旧数据则更新数据
    '出口参数:
    '返回值:	True/Fal
    '调用:
    '------------------------------------------------------------------------
    Public Function SaveToDB() As Boolean
        On Error GoTo LErr0
        Dim strSQL As String
        Dim bRet As Boolean

        If G_objService.DB_IsConnect() Then                             '数据库已联通
            Select Case lObjStatus
                Case SysObjStatusConstants.EnmNew                                   '新增数据保存
                    strSQL = GetInsertSQL()
                    ' The returned ID replaces the field even when the insert fails, so after a
                    ' failed insert SupInvoiceID holds the value at or below zero that came back.
                    lSupInvoiceID = G_objService.DB_GetInsertID(strSQL, False)
                    If lSupInvoiceID > 0 Then                                       '成功插入新数据
                        lObjStatus = SysObjStatusConstants.EnmLoaded      '数据刚刚载入
                        bRet = True
                    Else
                        strErrorMsg = "新增数据错误!"
                        GoTo LErr0
                    End If
                Case SysObjStatusConstants.EnmEdited                    '更新数据保存
                    ' The update targets the row named by lSupInvoiceID, so an EnmEdited object
                    ' must still hold the ID it was loaded with.
                    strSQL = GetUpdateSQL()
                    If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                        lObjStatus = SysObjStatusConstants.EnmLoaded      '刚刚更新入数据库
                        bRet = True
                    Else
                        strErrorMsg = "更新数据错误!"
                        GoTo LErr0
                    End If
                Case SysObjStatusConstants.EnmLoaded                    '目前数据等于DB中的数据
                    bRet = True
                ' EnmNull, EnmNormalEdited and any other value end here, so a freshly constructed
                ' or cleared object is refused until its status is set.
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    GoTo LErr0
            End Select
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo LErr0
        End If

        Return bRet

' Unlike LoadFromDB, a failed save keeps the object's data and status, so the caller can correct
' the problem and call SaveToDB again.
LErr0:
        '------------------Error deal
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function
    '------------------------------------------------------------------------
    '函数名: Function Delete() As Boolean
    '入口参数:	Key 属性值;不输入的话，为当前值;
    '功能:	删除数据库中特定数据。若数据已被删除，则返回真
    '出口参数:
    '返回值:	True/False
    '调用:
    '------------------------------------------------------------------------
    Public Function Delete(Optional ByVal lKey As Integer = -1) As Boolean
        Dim strSQL As String
        Dim bRet As Boolean

        '------------------Delete record from DB
        On Error GoTo LErr0
        If lKey < 0 Then lKey = lSupInvoiceID
        If lKey < 0 Then
            ' With no key at all, the method returns False with a prompt message but without the
            ' ErrorToString suffix that other failures get.
            Delete = False
            strErrorMsg = "请输入编号!"
            Exit Function
        End If
        bRet = False

        If G_objService.DB_IsConnect() Then                                     '数据库已联通
            strSQL = "Delete From SvcInvoiceSupplierTB "
            ' The key may name a different row from the loaded one, yet on success ClearData still
            ' wipes this object.
            strSQL = strSQL & "Where SupInvoiceID= " & lKey
            If G_objService.DB_ExecUpdateSQL(strSQL, False) Then                '删除数据成功
                lObjStatus = SysObjStatusConstants.EnmNull                  '数据刚刚被删除
                bRet = True
            Else
                strErrorMsg = "删除数据错误!"
                GoTo LErr0
            End If
            bRet = True
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo LErr0
        End If
        '------------------将信息清零
        ClearData()
        ' This line is reached only after a successful delete, and by then the object is cleared,
        ' with status EnmNull and ID -1.
        Return bRet

LErr0:
        '------------------Error deal
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    '------------------------------------------------------------------------
    '函数名: Function LoadDataFromDB() As Boolean
    '入口参数:	Key 属性值
    '功能:	从本数据表中查询制定Key值的数据,并将其置于本对象中
    '出口参数:
    '返回值:	True/Fal
    '调用:
    '------------------------------------------------------------------------
    Private Function LoadDataFromDB(ByVal lKey As Integer) As Boolean
        Dim strSelSQL As String
        Dim rsTemp As ADODB.Recordset

        On Error GoTo LErr0

        '查询DB,但先不将信息置于对象的属性中，以免错误时将数据丢失
        strSelSQL = "Select * From SvcInvoiceSupplierTB Where SupInvoiceID = " & lKey
        rsTemp = G_objService.DB_ExecSelectSQL(strSelSQL, False)

        '如果数据不存在，则返回假
        If rsTemp.EOF Then
            rsTemp.Close()
            Return False
        End If

        '将数据加载至对象中
        lSupInvoiceID = CInt(G_objService.SB_MyVal(rsTemp.Fields("SupInvoiceID").Value))
        strSupInvoiceCode = G_objService.SB_MyTrim(rsTemp.Fields("SupInvoiceCode").Value)
        strAccountCode = G_objService.SB_MyTrim(rsTemp.Fields("AccountCode").Value)
        strCheckCode = G_objService.SB_MyTrim(rsTemp.Fields("CheckCode").Value)
        strInvoiceType = G_objService.SB_MyTrim(rsTemp.Fields("InvoiceType").Value)
        dtInvoiceDate = G_objService.DB_MyDate(rsTemp.Fields("InvoiceDate").Value)
        lInvoiceDeduResult = CInt(G_objService.SB_MyVal(rsTemp.Fields("InvoiceDeduResult").Value))
        strSalesTaxNo = G_objService.SB_MyTrim(rsTemp.Fields("SalesTaxNo").Value)
        strSalesName = G_objService.SB_MyTrim(rsTemp.Fields("SalesName").Value)
        strSalesBank = G_objService.SB_MyTrim(rsTemp.Fields("SalesBank").Value)
        strSalesAddress = G_objService.SB_MyTrim(rsTemp.Fields("SalesAddress").Value)
        strTaxRate = G_objService.SB_MyTrim(rsTemp.Fields("TaxRate").Value)
        dAmountTax = G_objService.SB_MyVal(rsTemp.Fields("AmountTax").Value)
        dTotalTax = G_objService.SB_MyVal(rsTemp.Fields("TotalTax").Value)
        dTotalAmount = G_objService.SB_MyVal(rsTemp.Fields("TotalAmount").Value)
        strRemarks = G_objService.SB_MyTrim(rsTemp.Fields("Remarks").Value)
        lState = CInt(G_objService.SB_MyVal(rsTemp.Fields("State").Value))
        lSigninStatus = CInt(G_objService.SB_MyVal(rsTemp.Fields("SigninStatus").Value))
        strOther1 = G_objService.SB_MyTrim(rsTemp.Fields("Other1").Value)
        strOther2 = G_objService.SB_MyTrim(rsTemp.Fields("Other2").Value)
        rsTemp.Close()

        Return True
LErr0:
        ' The recordset is closed only if it exists and is still open, because the error may come
        ' from the query itself before rsTemp was assigned.
        If Not rsTemp Is Nothing AndAlso rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False
    End Function

    '------------------------------------------------------------------------
    '函数名: Function GetUpdateSQL() As String
    '入口参数:
    '功能:	产生保存数据时所需执行的更新SQL指令
    '出口参数:
    '返回值:	SQL字符串
    '调用:
    '------------------------------------------------------------------------
    Friend Function GetUpdateSQL() As String
        Dim strSQL As String
        '更新不包括Key值
        strSQL = "Update SvcInvoiceSupplierTB Set "
        ' Text values go through SB_FormatSQLString inside single quotes, dates are written as
        ' yyyy-MM-dd HH:mm:ss text, and numbers are concatenated unquoted.
        strSQL = strSQL & "SupInvoiceCode='" & G_objService.SB_FormatSQLString(strSupInvoiceCode) & "',"
        strSQL = strSQL & "AccountCode='" & G_objService.SB_FormatSQLString(strAccountCode) & "',"
        strSQL = strSQL & "CheckCode='" & G_objService.SB_FormatSQLString(strCheckCode) & "',"
        strSQL = strSQL & "InvoiceType='" & G_objService.SB_FormatSQLString(strInvoiceType) & "',"
        strSQL = strSQL & "InvoiceDate='" & Format(dtInvoiceDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL = strSQL & "InvoiceDeduResult=" & lInvoiceDeduResult & ","
        strSQL = strSQL & "SalesTaxNo='" & G_objService.SB_FormatSQLString(strSalesTaxNo) & "',"
        strSQL = strSQL & "SalesName='" & G_objService.SB_FormatSQLString(strSalesName) & "',"
        strSQL = strSQL & "SalesBank='" & G_objService.SB_FormatSQLString(strSalesBank) & "',"
        strSQL = strSQL & "SalesAddress='" & G_objService.SB_FormatSQLString(strSalesAddress) & "',"
        strSQL = strSQL & "TaxRate='" & G_objService.SB_FormatSQLString(strTaxRate) & "',"
        strSQL = strSQL & "AmountTax=" & dAmountTax & ","
        strSQL = strSQL & "TotalTax=" & dTotalTax & ","
        strSQL = strSQL & "TotalAmount=" & dTotalAmount & ","
        strSQL = strSQL & "Remarks='" & G_objService.SB_FormatSQLString(strRemarks) & "',"
        strSQL = strSQL & "State=" & lState & ","
        strSQL = strSQL & "SigninStatus=" & lSigninStatus & ","
        strSQL = strSQL & "Other1='" & G_objService.SB_FormatSQLString(strOther1) & "',"
        strSQL = strSQL & "Other2='" & G_objService.SB_FormatSQLString(strOther2) & "'"

        ' The Where clause names only the row held in lSupInvoiceID, which SaveToDB relies on for
        ' EnmEdited objects.
        strSQL = strSQL & " Where SupInvoiceID=" & lSupInvoiceID

        Return strSQL
    End Function

    '------------------------------------------------------------------------
    '函数名: Function GetInsertSQL() As String
    '入口参数:
    '功能:	产生保存数据时所需执行的插入新数据SQL指令
    '出口参数:
    '返回值:	SQL字符串
    '调用:
    '------------------------------------------------------------------------
    Friend Function GetInsertSQL() As String
        Dim strSQL As String

        ' SupInvoiceID is left out of the column list so the database assigns it, and SaveToDB
        ' reads it back through DB_GetInsertID.
        strSQL = "Insert Into SvcInvoiceSupplierTB ("
        strSQL = strSQL & "SupInvoiceCode,"
        strSQL = strSQL & "AccountCode,"
        strSQL = strSQL & "CheckCode,"
        strSQL = strSQL & "InvoiceType,"
        strSQL = strSQL & "InvoiceDate,"
        strSQL = strSQL & "InvoiceDeduResult,"
        strSQL = strSQL & "SalesTaxNo,"
        strSQL = strSQL & "SalesName,"
        strSQL = strSQL & "SalesBank,"
        strSQL = strSQL & "SalesAddress,"
        strSQL = strSQL & "TaxRate,"
        strSQL = strSQL & "AmountTax,"
        strSQL = strSQL & "TotalTax,"
        strSQL = strSQL & "TotalAmount,"
        strSQL = strSQL & "Remarks,"
        strSQL = strSQL & "State,"
        strSQL = strSQL & "SigninStatus,"
        strSQL = strSQL & "Other1,"
        strSQL = strSQL & "Other2"
        ' The 19 values below must stay in the same order as the 19 columns above.
        ' InvoiceDeduResult is sent quoted here, while the three amounts, State and SigninStatus
        ' are sent unquoted.
        strSQL = strSQL & ") Values("
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strSupInvoiceCode) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strAccountCode) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strCheckCode) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strInvoiceType) & "',"
        strSQL = strSQL & "'" & Format(dtInvoiceDate, "yyyy-MM-dd HH:mm:ss") & "',"
        strSQL = strSQL & "'" & lInvoiceDeduResult & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strSalesTaxNo) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strSalesName) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strSalesBank) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strSalesAddress) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strTaxRate) & "',"
        strSQL = strSQL & dAmountTax & ","
        strSQL = strSQL & dTotalTax & ","
        strSQL = strSQL & dTotalAmount & ","
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strRemarks) & "',"
        strSQL = strSQL & lState & ","
        strSQL = strSQL & lSigninStatus & ","
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strOther1) & "',"
        strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strOther2) & "'"

        strSQL = strSQL & ")"

        Return strSQL
    End Function

    '------------------------------------------------------------------------
    '函数名: Function ClearData() As Boolean
    '入口参数:
    '功能:	清空数据并将当前对象状态置为EmtNull
    '出口参数:
    '返回值:	True/False
    '调用:
    '------------------------------------------------------------------------
    Public Sub ClearData(Optional ByVal bCopy As Boolean = False)

        ' The constructor and the failure paths depend on this reset: with status EnmNull,
        ' SaveToDB refuses the object until ObjStatus is set to EnmNew.
        lObjStatus = SysObjStatusConstants.EnmNull

        ' -1 is the no-record marker checked by LoadFromDB, CopyFromDB and Delete.
        lSupInvoiceID = -1
        strSupInvoiceCode = ""
        strAccountCode = ""
        strCheckCode = ""
        strInvoiceType = ""
        ' The string is converted to a Date, giving the fixed default that an insert writes unless
        ' InvoiceDate is set.
        dtInvoiceDate = "1900-01-01"
        lInvoiceDeduResult = 0
        strSalesTaxNo = ""
        strSalesName = ""
        strSalesBank = ""
        strSalesAddress = ""
        strTaxRate = ""
        dAmountTax = 0
        dTotalTax = 0
        dTotalAmount = 0
        strRemarks = ""
        ' State and SigninStatus default to -1 rather than 0, and an insert writes these defaults
        ' unless they are set.
        lState = -1
        lSigninStatus = -1
        strOther1 = ""
        strOther2 = ""

    End Sub

    '------------------------------------------------------------------------
    '函数名: Sub SetDefaultNew()
    '入口参数:
    '功能:	对新数据赋默认值
    '出口参数:
    '返回值:
    '调用:
    '------------------------------------------------------------------------
    Private Sub SetDefaultNew()
        '------------------将信息清零
        ClearData()
    End Sub

    '------------------------------------------------------------------------
    '函数名: Sub ChangeObjStatus()
    '入口参数:
    '功能:	根据数据被改变的情况来调整对象的状态
    '出口参数:
    '返回值:
    '调用:
    '------------------------------------------------------------------------
    Private Sub ChangeObjStatus()
        ' Only EnmLoaded changes, and it becomes EnmEdited. EnmNew stays new so an edited new
        ' object is still inserted, EnmEdited stays edited, and EnmNull is left alone so setting
        ' properties on a cleared object does not make it saveable.
        Select Case lObjStatus
            Case SysObjStatusConstants.EnmNull
            Case SysObjStatusConstants.EnmNew
            Case SysObjStatusConstants.EnmEdited
            Case SysObjStatusConstants.EnmLoaded
                lObjStatus = SysObjStatusConstants.EnmEdited
            Case SysObjStatusConstants.EnmNormalEdited
        End Select
    End Sub

    ''' <summary>
    ''' Links a supplier invoice to the SvcInvoice row lInvoID. It reads the chosen supplier rows,
    ''' the invoice's current AccountCode and the invoice's fee totals. It refuses the link if more
    ''' than one supplier row matched, the invoice already has an AccountCode, or the amounts
    ''' differ. Otherwise it writes the AccountCode to SvcInvoice and sets SigninStatus to 1 on the
    ''' chosen supplier rows.
    ''' </summary>
    Public Function UpdateSupInvoiceAccountCode(ByVal lInvoID As Integer, ByVal SupInvoiceIDs As String) As Boolean
        ' These locals shadow the fields of the same names, so this method never reads or changes
        ' the loaded record.
        Dim strAccountCode As String = ""
        Dim strAccountCode_Old As String = ""
        Dim dAmountTax As Double = 0
        Dim dTotalTax As Double = 0
        Dim dFeeAmountTotal As Double = 0
        Dim dFeeTotal As Double = 0

        If SupInvoiceIDs IsNot Nothing Then
            Dim lstIDs As New List(Of String)
            ' Blank entries are dropped, and each other entry is rewritten as the text of CInt of
            ' its SB_MyVal value, so only integer text reaches the In list below.
            For Each strID As String In SupInvoiceIDs.Split(","c)
                If strID.Trim() <> "" Then lstIDs.Add(CInt(G_objService.SB_MyVal(strID)).ToString())
            Next
            SupInvoiceIDs = String.Join(",", lstIDs)
        End If

        Dim sql As String = "select AccountCode,TotalAmount,TotalTax from SvcInvoiceSupplierTB where SupInvoiceID in (" & SupInvoiceIDs & ")"
        Dim dts As DataTable = G_objService.DB_ExecSelectSQLTable(sql, False)
        If dts.Rows.Count > 0 Then
            For i As Integer = 0 To dts.Rows.Count - 1
                ' Account codes are joined with "/", so a second row leaves a "/" that the check
                ' further down rejects. The two amounts are overwritten on each row, so with one
                ' row they hold that row's TotalAmount and TotalTax, rounded to 2 places.
                strAccountCode = strAccountCode & dts.Rows(i)("AccountCode").ToString & "/"
                dAmountTax = Math.Round(G_objService.SB_MyVal(dts.Rows(i)("TotalAmount")), 2)
                dTotalTax = Math.Round(G_objService.SB_MyVal(dts.Rows(i)("TotalTax")), 2)
            Next
        End If
        If strAccountCode <> "" Then
            ' Drops the trailing "/" so that one row gives just its code; for example, "A1/"
            ' becomes "A1".
            strAccountCode = strAccountCode.Substring(0, strAccountCode.Length - 1)
        End If

        Dim sql2 As String = "select AccountCode from SvcInvoice where InvoiceID=" & lInvoID
        Dim dts2 As DataTable = G_objService.DB_ExecSelectSQLTable(sql2, False)
        If dts2.Rows.Count > 0 Then
            ' A non-empty AccountCode here means the invoice is already linked, which blocks the
            ' update below.
            strAccountCode_Old = dts2.Rows(0)("AccountCode").ToString
        End If

        ' Each SvcInvoiceFee row of the invoice is split into a net part and a tax part. When
        ' TaxAmount exceeds 1000, FeeAmount is divided by TaxAmount/1000: TaxAmount 2000 and
        ' FeeAmount 100 give net 100/2=50 and tax 100*(1-1/2)=50. Otherwise the whole FeeAmount is
        ' net and tax is 0. TaxDifference moves value from net to tax, each part is rounded to 2
        ' places, and the window sums with distinct return one total row for the invoice.
        Dim sql3 As String = "select distinct invoiceid,sum(FeeAmountTotal) over(partition by invoiceid) FeeAmountTotal,SUM(FeeTotal) over(partition by invoiceid) FeeTotal from " & vbCrLf &
"(select invoiceid,round((case when TaxAmount>1000 then FeeAmount/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT) else SvcInvoiceFee.FeeAmount end)-ISNULL(TaxDifference,0),2) FeeAmountTotal,round((case when SvcInvoiceFee.TaxAmount>1000 " & vbCrLf &
"then FeeAmount*(1-1/CAST(SvcInvoiceFee.TaxAmount/1000 AS FLOAT)) else 0 end)+ISNULL(TaxDifference,0),2) FeeTotal from SvcInvoiceFee where INVOICEID=" & lInvoID & ") tab"
        Dim dts3 As DataTable = G_objService.DB_ExecSelectSQLTable(sql3, False)
        If dts3.Rows.Count > 0 Then
            ' With no fee rows, both totals stay at 0, so the comparison below then demands zero
            ' amounts from the supplier invoice.
            dFeeAmountTotal = Math.Round(G_objService.SB_MyVal(dts3.Rows(0)("FeeAmountTotal")), 2)
            dFeeTotal = Math.Round(G_objService.SB_MyVal(dts3.Rows(0)("FeeTotal")), 2)
        End If

        If strAccountCode.Contains("/") Then
            strErrorMsg = "只能勾选一张进项发票！"
            Return False
        End If
        If strAccountCode_Old <> "" Then
            strErrorMsg = "已勾选进项发票！"
            Return False
        End If
        ' This is an exact comparison of values already rounded to 2 places: the supplier
        ' TotalAmount must equal the fee net total, and its TotalTax must equal the fee tax total.
        If dAmountTax <> dFeeAmountTotal Or dTotalTax <> dFeeTotal Then
            strErrorMsg = "进项发票税额和不含税金额不一致，请核对！"
            Return False
        End If

        Dim strSQL As String = "Update SvcInvoice set AccountCode='" & G_objService.SB_FormatSQLString(strAccountCode) & "' Where InvoiceID=" & lInvoID
        If Not G_objService.DB_ExecUpdateSQL(strSQL, False) Then
            strErrorMsg = "保存失败，请重试！"
            Return False
        Else
            ' The supplier rows are flagged only after the invoice update has succeeded, and True
            ' is returned whatever this second update reports.
            G_objService.DB_ExecUpdateSQL("Update SvcInvoiceSupplierTB set SigninStatus=1 Where SupInvoiceID in (" & SupInvoiceIDs & ")", False)
            Return True
        End If
    End Function


End Class
