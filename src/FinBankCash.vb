' Maps one row of the FinBankCash table, keyed by BankCashID, onto an object with one typed
' property per column, and moves that row to and from the database through G_objService, which
' SetService assigns only when the service is connected. A newly built or cleared object has ID -1
' and status SysObjNew. LoadFromDB fills the fields through LoadDataFromDB and marks the object
' SysObjFullLoad. Every column setter calls ChangeObjStatus on a real change, which turns a loaded
' object into SysObjUpdate, and SaveToDB reads that status to run the GetInsertSQL statement, the
' GetUpdateSQL statement or no write at all. Failures come back as False with text appended to
' ErrorMessage, not as exceptions.
Imports AWSysBase.SysConst
Imports ADODB
Imports Newtonsoft.Json
Imports AWSysBase

''' <summary>
''' An instance holds one row at a time. LoadFromDB, a failed load, a successful Delete and
''' ClearData each overwrite the whole field set, so a caller that needs the previous contents must
''' copy them out first.
''' </summary>
Public Class FinBankCash
    Inherits SysBaseCargo

    ' 对象状态
    Private lObjStatus As SysObjStatusConstants
    ''' <summary>
    ''' ClearData never resets this field. LoadFromDB, SaveToDB, Delete and LoadDataFromDB append to
    ''' it, so text from earlier failures stays in front until the caller resets ErrorMessage.
    ''' </summary>
    Private strErrorMsg As String
    ''' <summary>
    ''' A value of -1 means the object holds no stored row. LoadDataFromDB sets it from the row,
    ''' SaveToDB sets it from the insert ID, and ClearData and CopyFromDB set it back to -1.
    ''' </summary>
    Private lBankCashID As Integer
    ''' <summary>
    ''' Every Date field starts at 1900-01-01 through ClearData and is written to SQL as a quoted
    ''' 'yyyy-MM-dd HH:mm:ss' literal. An unset date is therefore stored as '1900-01-01 00:00:00',
    ''' not as NULL.
    ''' </summary>
    Private dtMakingDate As Date
    Private strMakingPersonNo As String
    Private dtLatestDate As Date
    Private strLatestPersonNo As String
    Private lBankType As Integer
    Private lCdtDbtType As Integer
    Private strCdtDbtObjectNo As String
    Private strCdtDbtObjectName As String
    Private dtBankDate As Date
    Private lBankCurrency As Integer
    ''' <summary>
    ''' Double amounts go into SQL as unquoted text. For example, 1234.5 becomes BankAmount=1234.5
    ''' in the UPDATE and 1234.5 in the INSERT value list.
    ''' </summary>
    Private dBankAmount As Double
    Private strBankNo As String
    Private strBankName As String
    Private lFeeCurrency As Integer
    Private dFeeAmount As Double
    Private strFeeBankNo As String
    Private strFeeBankName As String
    Private lBankRate As Integer
    Private strSectionNo As String
    Private strBankRemark As String
    Private lPostedType As Integer
    Private strBankNumber As String
    Private strAccountRemark As String
    Private strDepartmentNo As String
    Private dOverFeeAmount As Double
    Private strBankCashCode As String
    Private strCustomerCode As String
    Private lCodeType As Integer
    ''' <summary>
    ''' ClearData sets this field to -1, while most other integer fields default to 0.
    ''' </summary>
    Private lOrderBillID As Integer
    Private lSettledType As Integer
    Private strSubVoucherCode As String
    Private strOppositeBank As String
    Private strOppositeBankAccount As String
    Private lFrmType As Integer
    ''' <summary>
    ''' This flag is stored and loaded like any other column. The Delete method removes the row
    ''' outright and neither reads nor sets it.
    ''' </summary>
    Private lDeleteFlag As Integer
    Private strDeletePsnNo As String
    Private dtDeleteDate As Date
    ''' <summary>
    ''' Like lOrderBillID, this field defaults to -1 rather than 0.
    ''' </summary>
    Private lVoucherID As Integer
    Private lPostedFlag As Integer
    Private strPostedPersonNo As String
    Private dtPostedDate As Date
    Private strBankAccount As String
    Private dOccupyAmount As Double
    Private dtBegindate As Date
    Private lEffectFlag As Integer

    ''' <summary>
    ''' Every instance starts in the cleared state, with status SysObjNew and BankCashID -1. Setting
    ''' properties and calling SaveToDB straight away therefore performs an insert.
    ''' </summary>
    Sub New()
        SetDefaultNew()
    End Sub
    Public Function SetService(ByVal objSvc As SysServer) As Boolean

        ' A service that reports no connection is rejected and G_objService is left as it was. The
        ' caller gets False and must not rely on the new service being in use.
        If objSvc.DB_IsConnect Then
            G_objService = objSvc
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>
    ''' The setter assigns without calling ChangeObjStatus, so a caller can force SaveToDB to
    ''' insert, update or skip. Setting SysObjNull makes the next SaveToDB fail with the state
    ''' error.
    ''' </summary>
    Public Property ObjStatus() As SysObjStatusConstants
        Get
            Return lObjStatus
        End Get
        Set(ByVal Value As SysObjStatusConstants)
            If lObjStatus <> Value Then lObjStatus = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter is the only place the message is reset. Set it to an empty string before a call
    ''' to read only that call's error text.
    ''' </summary>
    Public Property ErrorMessage() As String
        Get
            Return strErrorMsg
        End Get
        Set(ByVal Value As String)
            strErrorMsg = Value
        End Set
    End Property
    ''' <summary>
    ''' Unlike the column properties, changing the ID does not call ChangeObjStatus. On a loaded,
    ''' unchanged object the next SaveToDB writes nothing. On a SysObjUpdate object, the UPDATE's
    ''' WHERE clause targets the newly assigned ID.
    ''' </summary>
    Public  Property BankCashID() As Integer
        Get
            Return lBankCashID
        End Get
        Set(ByVal Value As Integer)
            lBankCashID = Value
        End Set
    End Property
    ''' <summary>
    ''' Every column setter below follows this pattern: it assigns and calls ChangeObjStatus only
    ''' when the value differs. Writing back the same value leaves a loaded object at
    ''' SysObjFullLoad, so SaveToDB skips the database.
    ''' </summary>
    Public Property MakingDate() As Date
        Get
            Return dtMakingDate
        End Get
        Set(ByVal Value As Date)
            If dtMakingDate <> Value Then
                dtMakingDate = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property MakingPersonNo() As String
        Get
            Return strMakingPersonNo
        End Get
        Set(ByVal Value As String)
            ' The VB string <> operator treats Nothing and an empty string as equal. Assigning
            ' Nothing over an empty field therefore counts as no change and leaves the field at
            ' "".
            If strMakingPersonNo <> Value Then
                strMakingPersonNo = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property LatestDate() As Date
        Get
            Return dtLatestDate
        End Get
        Set(ByVal Value As Date)
            If dtLatestDate <> Value Then
                dtLatestDate = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property LatestPersonNo() As String
        Get
            Return strLatestPersonNo
        End Get
        Set(ByVal Value As String)
            If strLatestPersonNo <> Value Then
                strLatestPersonNo = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankType() As Integer
        Get
            Return lBankType
        End Get
        Set(ByVal Value As Integer)
            If lBankType <> Value Then
                lBankType = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property CdtDbtType() As Integer
        Get
            Return lCdtDbtType
        End Get
        Set(ByVal Value As Integer)
            If lCdtDbtType <> Value Then
                lCdtDbtType = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property CdtDbtObjectNo() As String
        Get
            Return strCdtDbtObjectNo
        End Get
        Set(ByVal Value As String)
            If strCdtDbtObjectNo <> Value Then
                strCdtDbtObjectNo = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property CdtDbtObjectName() As String
        Get
            Return strCdtDbtObjectName
        End Get
        Set(ByVal Value As String)
            If strCdtDbtObjectName <> Value Then
                strCdtDbtObjectName = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankDate() As Date
        Get
            Return dtBankDate
        End Get
        Set(ByVal Value As Date)
            If dtBankDate <> Value Then
                dtBankDate = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankCurrency() As Integer
        Get
            Return lBankCurrency
        End Get
        Set(ByVal Value As Integer)
            If lBankCurrency <> Value Then
                lBankCurrency = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The comparison is an exact Double comparison, so any difference at all flags a loaded object
    ''' for update, even a tiny rounding difference.
    ''' </summary>
    Public Property BankAmount() As Double
        Get
            Return dBankAmount
        End Get
        Set(ByVal Value As Double)
            If dBankAmount <> Value Then
                dBankAmount = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankNo() As String
        Get
            Return strBankNo
        End Get
        Set(ByVal Value As String)
            If strBankNo <> Value Then
                strBankNo = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankName() As String
        Get
            Return strBankName
        End Get
        Set(ByVal Value As String)
            If strBankName <> Value Then
                strBankName = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property FeeCurrency() As Integer
        Get
            Return lFeeCurrency
        End Get
        Set(ByVal Value As Integer)
            If lFeeCurrency <> Value Then
                lFeeCurrency = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property FeeAmount() As Double
        Get
            Return dFeeAmount
        End Get
        Set(ByVal Value As Double)
            If dFeeAmount <> Value Then
                dFeeAmount = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property FeeBankNo() As String
        Get
            Return strFeeBankNo
        End Get
        Set(ByVal Value As String)
            If strFeeBankNo <> Value Then
                strFeeBankNo = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property FeeBankName() As String
        Get
            Return strFeeBankName
        End Get
        Set(ByVal Value As String)
            If strFeeBankName <> Value Then
                strFeeBankName = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankRate() As Integer
        Get
            Return lBankRate
        End Get
        Set(ByVal Value As Integer)
            If lBankRate <> Value Then
                lBankRate = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property SectionNo() As String
        Get
            Return strSectionNo
        End Get
        Set(ByVal Value As String)
            If strSectionNo <> Value Then
                strSectionNo = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankRemark() As String
        Get
            Return strBankRemark
        End Get
        Set(ByVal Value As String)
            If strBankRemark <> Value Then
                strBankRemark = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property PostedType() As Integer
        Get
            Return lPostedType
        End Get
        Set(ByVal Value As Integer)
            If lPostedType <> Value Then
                lPostedType = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankNumber() As String
        Get
            Return strBankNumber
        End Get
        Set(ByVal Value As String)
            If strBankNumber <> Value Then
                strBankNumber = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property AccountRemark() As String
        Get
            Return strAccountRemark
        End Get
        Set(ByVal Value As String)
            If strAccountRemark <> Value Then
                strAccountRemark = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property DepartmentNo() As String
        Get
            Return strDepartmentNo
        End Get
        Set(ByVal Value As String)
            If strDepartmentNo <> Value Then
                strDepartmentNo = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property OverFeeAmount() As Double
        Get
            Return dOverFeeAmount
        End Get
        Set(ByVal Value As Double)
            If dOverFeeAmount <> Value Then
                dOverFeeAmount = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankCashCode() As String
        Get
            Return strBankCashCode
        End Get
        Set(ByVal Value As String)
            If strBankCashCode <> Value Then
                strBankCashCode = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property CustomerCode() As String
        Get
            Return strCustomerCode
        End Get
        Set(ByVal Value As String)
            If strCustomerCode <> Value Then
                strCustomerCode = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property CodeType() As Integer
        Get
            Return lCodeType
        End Get
        Set(ByVal Value As Integer)
            If lCodeType <> Value Then
                lCodeType = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' <summary>
    ''' The -1 default from ClearData passes unchanged into both the INSERT and the UPDATE as the
    ''' bare number -1.
    ''' </summary>
    Public Property OrderBillID() As Integer
        Get
            Return lOrderBillID
        End Get
        Set(ByVal Value As Integer)
            If lOrderBillID <> Value Then
                lOrderBillID = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property SettledType() As Integer
        Get
            Return lSettledType
        End Get
        Set(ByVal Value As Integer)
            If lSettledType <> Value Then
                lSettledType = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property SubVoucherCode() As String
        Get
            Return strSubVoucherCode
        End Get
        Set(ByVal Value As String)
            If strSubVoucherCode <> Value Then
                strSubVoucherCode = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property OppositeBank() As String
        Get
            Return strOppositeBank
        End Get
        Set(ByVal Value As String)
            If strOppositeBank <> Value Then
                strOppositeBank = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property OppositeBankAccount() As String
        Get
            Return strOppositeBankAccount
        End Get
        Set(ByVal Value As String)
            If strOppositeBankAccount <> Value Then
                strOppositeBankAccount = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property FrmType() As Integer
        Get
            Return lFrmType
        End Get
        Set(ByVal Value As Integer)
            If lFrmType <> Value Then
                lFrmType = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property DeleteFlag() As Integer
        Get
            Return lDeleteFlag
        End Get
        Set(ByVal Value As Integer)
            If lDeleteFlag <> Value Then
                lDeleteFlag = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property DeletePsnNo() As String
        Get
            Return strDeletePsnNo
        End Get
        Set(ByVal Value As String)
            If strDeletePsnNo <> Value Then
                strDeletePsnNo = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' <summary>
    ''' This value is written as a date literal even when it was never set, so a row built from a
    ''' cleared object stores the 1900-01-01 default here.
    ''' </summary>
    Public Property DeleteDate() As Date
        Get
            Return dtDeleteDate
        End Get
        Set(ByVal Value As Date)
            If dtDeleteDate <> Value Then
                dtDeleteDate = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property VoucherID() As Integer
        Get
            Return lVoucherID
        End Get
        Set(ByVal Value As Integer)
            If lVoucherID <> Value Then
                lVoucherID = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property PostedFlag() As Integer
        Get
            Return lPostedFlag
        End Get
        Set(ByVal Value As Integer)
            If lPostedFlag <> Value Then
                lPostedFlag = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property PostedPersonNo() As String
        Get
            Return strPostedPersonNo
        End Get
        Set(ByVal Value As String)
            If strPostedPersonNo <> Value Then
                strPostedPersonNo = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' <summary>
    ''' PostedDate is written the same way: the cleared default goes out as '1900-01-01 00:00:00'
    ''' unless a caller assigns a real value.
    ''' </summary>
    Public Property PostedDate() As Date
        Get
            Return dtPostedDate
        End Get
        Set(ByVal Value As Date)
            If dtPostedDate <> Value Then
                dtPostedDate = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property BankAccount() As String
        Get
            Return strBankAccount
        End Get
        Set(ByVal Value As String)
            If strBankAccount <> Value Then
                strBankAccount = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property OccupyAmount() As Double
        Get
            Return dOccupyAmount
        End Get
        Set(ByVal Value As Double)
            If dOccupyAmount <> Value Then
                dOccupyAmount = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    Public Property Begindate() As Date
        Get
            Return dtBegindate
        End Get
        Set(ByVal Value As Date)
            If dtBegindate <> Value Then
                dtBegindate = Value
                ChangeObjStatus()
            End If
        End Set
    End Property
    ''' <summary>
    ''' EffectFlag is the last column in both GetUpdateSQL and GetInsertSQL. A new column added
    ''' after it must move the trailing comma in both builders.
    ''' </summary>
    Public Property EffectFlag() As Integer
        Get
            Return lEffectFlag
        End Get
        Set(ByVal Value As Integer)
            If lEffectFlag <> Value Then
                lEffectFlag = Value
                ChangeObjStatus()
            End If
        End Set
    End Property

    ''' <summary>
    ''' A key of -1 (the default) means reload the current BankCashID. If that ID is also negative,
    ''' the method returns False at once and touches neither the fields nor ErrorMessage. On any
    ''' other failure, including a missing row, ClearData wipes the object, so its previous contents
    ''' and ID are lost.
    ''' </summary>
    Public Function LoadFromDB(Optional ByVal lKey As Integer = -1) As Boolean

        On Error GoTo L1

        If lKey < 0 Then lKey = lBankCashID
        If lKey < 0 Then Return False

        Dim bReturn As Boolean = False

        ' The connection is checked before any query, so a disconnected service never reaches
        ' LoadDataFromDB.
        If G_objService.DB_IsConnect Then
            If LoadDataFromDB(lKey) Then
                ' LoadDataFromDB has already copied BankCashID from the row. This line sets it
                ' again to the requested key, which matches that column because the select filters
                ' on it.
                lBankCashID = lKey
                bReturn = True
            Else
                GoTo L1
            End If
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        ' The status is set only on success. LoadDataFromDB wrote the fields directly and bypassed
        ' the setters, so ChangeObjStatus never ran and the status must be set here.
        lObjStatus = SysObjStatusConstants.SysObjFullLoad

        Return bReturn

L1:

        ' ClearData also resets the status to SysObjNew, so after a failed load the next SaveToDB
        ' performs an insert of blank values.
        ClearData()
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False

    End Function
    ''' <summary>
    ''' Turns a stored row into an unsaved copy, so the next SaveToDB inserts a new row. If the key
    ''' is the row already loaded and unchanged, no query runs and only the status flips; BankCashID
    ''' keeps the old value until SaveToDB replaces it with the new insert ID. In every other case
    ''' the row is loaded through LoadFromDB and BankCashID is set to -1. This includes a
    ''' SysObjUpdate object with the same key, whose pending edits are discarded by the reload.
    ''' </summary>
    Public Function CopyFromDB(Optional ByVal lKey As Integer = -1) As Boolean

        If lKey < 0 Then lKey = lBankCashID
        If lKey < 0 Then
            Return False
        Else
            If lKey = lBankCashID And lObjStatus = SysObjStatusConstants.SysObjFullLoad Then
                lObjStatus = SysObjStatusConstants.SysObjNew
                Return True
            Else
                If LoadFromDB(lKey) Then
                    ' After the reload, the ID is set to -1 so the object no longer points at the
                    ' source row. The status becomes SysObjNew, so SaveToDB takes the insert
                    ' branch.
                    lBankCashID = -1
                    lObjStatus = SysObjStatusConstants.SysObjNew
                    Return True
                Else
                    Return False
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' The write is chosen from lObjStatus. A new object runs GetInsertSQL through DB_GetInsertID.
    ''' A loaded object whose BankAmount changed is SysObjUpdate, so it runs GetUpdateSQL. A loaded,
    ''' untouched object returns True with no SQL sent.
    ''' </summary>
    Public Function SaveToDB() As Boolean

        On Error GoTo L1

        Dim strSQL As String
        Dim bReturn As Boolean

        If G_objService.DB_IsConnect Then

            Select Case lObjStatus
                Case SysObjStatusConstants.SysObjNew

                    strSQL = GetInsertSQL()
                    ' Success requires a positive returned ID. A zero or negative result is
                    ' reported as an insert error, lBankCashID keeps that result and the status
                    ' stays SysObjNew, so a retry sends the INSERT again.
                    lBankCashID = G_objService.DB_GetInsertID(strSQL, False)

                    If lBankCashID > 0 Then
                        ' Marking the object loaded means a second SaveToDB with no edits in
                        ' between writes nothing more.
                        lObjStatus = SysObjStatusConstants.SysObjFullLoad
                        bReturn = True
                    Else
                        strErrorMsg = "新增数据错误!"
                        GoTo L1
                    End If

                Case SysObjStatusConstants.SysObjUpdate

                    strSQL = GetUpdateSQL()

                    ' On failure the status stays SysObjUpdate and the fields keep the unsaved
                    ' values, so the same UPDATE can be retried.
                    If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                        lObjStatus = SysObjStatusConstants.SysObjFullLoad
                        bReturn = True
                    Else
                        strErrorMsg = "更新数据错误!"
                        GoTo L1
                    End If

                ' A loaded object with no edits counts as saved, and no database call is made.
                Case SysObjStatusConstants.SysObjFullLoad
                    bReturn = True
                ' This branch is reached for SysObjNull or any other state, and nothing is
                ' written.
                Case Else
                    strErrorMsg = "当前对象状态错误!"
                    GoTo L1
            End Select
        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        Return bReturn
L1:
        ' ErrorToString appends the runtime error text after any message set above, and the result
        ' joins whatever ErrorMessage already held.
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False

    End Function
    ''' <summary>
    ''' Deletes the row by key, defaulting to the current BankCashID; the row is removed, not
    ''' flagged through DeleteFlag. On success this object is cleared through ClearData, even when
    ''' lKey named a row other than the one held. On failure the fields stay as they were.
    ''' </summary>
    Public Function Delete(Optional ByVal lKey As Integer = -1) As Boolean

        On Error GoTo L1

        If lKey < 0 Then lKey = lBankCashID
        If lKey < 0 Then
            ' This early exit returns False with a prompt message and bypasses L1, so no runtime
            ' error text is appended.
            Delete = False
            strErrorMsg = "请输入编号!"
            Exit Function
        End If

        Dim strSQL As String
        Dim bReturn As Boolean = False

        If G_objService.DB_IsConnect Then

            ' The key is an Integer passed through CStr, so it can only add digits and an optional
            ' minus sign to the statement.
            strSQL = "Delete From FinBankCash " & "Where BankCashID= " & CStr(lKey)

            '成功后
            If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
                ' ClearData below sets the status to SysObjNew again and the ID to -1, so the
                ' object then behaves like a fresh instance.
                lObjStatus = SysObjStatusConstants.SysObjNew
                bReturn = True
            Else
                strErrorMsg = "删除数据错误!"
                GoTo L1
            End If

            bReturn = True

        Else
            strErrorMsg = "没有数据库联结!"
            GoTo L1
        End If

        ClearData()
        Return bReturn
L1:
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False

    End Function

    ''' <summary>
    ''' Reads one row and copies every column straight into the fields, bypassing the setters so the
    ''' status is left for the caller to set. It returns False when no row matches or when reading
    ''' any column raises an error.
    ''' </summary>
    Private Function LoadDataFromDB(ByVal lKey As Integer) As Boolean

        On Error GoTo L0

        Dim rsTemp As Recordset
        Dim bReturn As Boolean

        ' The query looks like Select * From FinBankCash Where BankCashID = 42. Only the first row
        ' of the result is read.
        rsTemp = G_objService.DB_ExecSelectSQL("Select * From FinBankCash Where BankCashID = " & CStr(lKey), False)
        If rsTemp.EOF Then
            ' Exit Function returns the function's default value, False. The fields keep their
            ' previous values here, and LoadFromDB then clears them.
            bReturn = False
            rsTemp.Close()
            Exit Function
        Else
            bReturn = True
        End If

        ' Numeric columns go through SB_MyVal, text through SB_MyTrim and dates through DB_MyDate,
        ' all on G_objService. A column missing from the table raises an error and jumps to L0,
        ' leaving the fields partly overwritten.
        lBankCashID = G_objService.SB_MyVal(rsTemp.Fields("BankCashID").Value)
        dtMakingDate = G_objService.DB_MyDate(rsTemp.Fields("MakingDate").Value)
        strMakingPersonNo = G_objService.SB_MyTrim(rsTemp.Fields("MakingPersonNo").Value)
        dtLatestDate = G_objService.DB_MyDate(rsTemp.Fields("LatestDate").Value)
        strLatestPersonNo = G_objService.SB_MyTrim(rsTemp.Fields("LatestPersonNo").Value)
        lBankType = G_objService.SB_MyVal(rsTemp.Fields("BankType").Value)
        lCdtDbtType = G_objService.SB_MyVal(rsTemp.Fields("CdtDbtType").Value)
        strCdtDbtObjectNo = G_objService.SB_MyTrim(rsTemp.Fields("CdtDbtObjectNo").Value)
        strCdtDbtObjectName = G_objService.SB_MyTrim(rsTemp.Fields("CdtDbtObjectName").Value)
        dtBankDate = G_objService.DB_MyDate(rsTemp.Fields("BankDate").Value)
        lBankCurrency = G_objService.SB_MyVal(rsTemp.Fields("BankCurrency").Value)
        dBankAmount = G_objService.SB_MyVal(rsTemp.Fields("BankAmount").Value)
        strBankNo = G_objService.SB_MyTrim(rsTemp.Fields("BankNo").Value)
        strBankName = G_objService.SB_MyTrim(rsTemp.Fields("BankName").Value)
        lFeeCurrency = G_objService.SB_MyVal(rsTemp.Fields("FeeCurrency").Value)
        dFeeAmount = G_objService.SB_MyVal(rsTemp.Fields("FeeAmount").Value)
        strFeeBankNo = G_objService.SB_MyTrim(rsTemp.Fields("FeeBankNo").Value)
        strFeeBankName = G_objService.SB_MyTrim(rsTemp.Fields("FeeBankName").Value)
        lBankRate = G_objService.SB_MyVal(rsTemp.Fields("BankRate").Value)
        strSectionNo = G_objService.SB_MyTrim(rsTemp.Fields("SectionNo").Value)
        strBankRemark = G_objService.SB_MyTrim(rsTemp.Fields("BankRemark").Value)
        lPostedType = G_objService.SB_MyVal(rsTemp.Fields("PostedType").Value)
        strBankNumber = G_objService.SB_MyTrim(rsTemp.Fields("BankNumber").Value)
        strAccountRemark = G_objService.SB_MyTrim(rsTemp.Fields("AccountRemark").Value)
        strDepartmentNo = G_objService.SB_MyTrim(rsTemp.Fields("DepartmentNo").Value)
        dOverFeeAmount = G_objService.SB_MyVal(rsTemp.Fields("OverFeeAmount").Value)
        strBankCashCode = G_objService.SB_MyTrim(rsTemp.Fields("BankCashCode").Value)
        strCustomerCode = G_objService.SB_MyTrim(rsTemp.Fields("CustomerCode").Value)
        lCodeType = G_objService.SB_MyVal(rsTemp.Fields("CodeType").Value)
        lOrderBillID = G_objService.SB_MyVal(rsTemp.Fields("OrderBillID").Value)
        lSettledType = G_objService.SB_MyVal(rsTemp.Fields("SettledType").Value)
        strSubVoucherCode = G_objService.SB_MyTrim(rsTemp.Fields("SubVoucherCode").Value)
        strOppositeBank = G_objService.SB_MyTrim(rsTemp.Fields("OppositeBank").Value)
        strOppositeBankAccount = G_objService.SB_MyTrim(rsTemp.Fields("OppositeBankAccount").Value)
        lFrmType = G_objService.SB_MyVal(rsTemp.Fields("FrmType").Value)
        lDeleteFlag = G_objService.SB_MyVal(rsTemp.Fields("DeleteFlag").Value)
        strDeletePsnNo = G_objService.SB_MyTrim(rsTemp.Fields("DeletePsnNo").Value)
        dtDeleteDate = G_objService.DB_MyDate(rsTemp.Fields("DeleteDate").Value)
        lVoucherID = G_objService.SB_MyVal(rsTemp.Fields("VoucherID").Value)
        lPostedFlag = G_objService.SB_MyVal(rsTemp.Fields("PostedFlag").Value)
        strPostedPersonNo = G_objService.SB_MyTrim(rsTemp.Fields("PostedPersonNo").Value)
        dtPostedDate = G_objService.DB_MyDate(rsTemp.Fields("PostedDate").Value)
        strBankAccount = G_objService.SB_MyTrim(rsTemp.Fields("BankAccount").Value)
        dOccupyAmount = G_objService.SB_MyVal(rsTemp.Fields("OccupyAmount").Value)
        dtBegindate = G_objService.DB_MyDate(rsTemp.Fields("Begindate").Value)
        lEffectFlag = G_objService.SB_MyVal(rsTemp.Fields("EffectFlag").Value)
        rsTemp.Close()

        Return bReturn
L0:
        ' The recordset is closed only if it is open. rsTemp is still Nothing when
        ' DB_ExecSelectSQL itself failed before returning.
        If Not rsTemp Is Nothing AndAlso rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
        strErrorMsg = strErrorMsg & ErrorToString()
        Return False


    End Function

    ''' <summary>
    ''' Builds one UPDATE that sets every column except BankCashID, which appears only in the WHERE
    ''' clause, so it must hold the stored row's ID. Strings are quoted and passed through
    ''' SB_FormatSQLString, dates are formatted as quoted literals, and integers and doubles are
    ''' written bare.
    ''' </summary>
    Friend Function GetUpdateSQL() As String

        GetUpdateSQL = "Update FinBankCash Set "

        ' With this pattern, Format turns the cleared default into '1900-01-01 00:00:00'. HH gives
        ' 24-hour time, so afternoon times keep their hour values above 12.
        GetUpdateSQL = GetUpdateSQL & "MakingDate='" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetUpdateSQL = GetUpdateSQL & "MakingPersonNo='" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        GetUpdateSQL = GetUpdateSQL & "LatestDate='" & Format(dtLatestDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetUpdateSQL = GetUpdateSQL & "LatestPersonNo='" & G_objService.SB_FormatSQLString(strLatestPersonNo) & "',"
        GetUpdateSQL = GetUpdateSQL & "BankType=" & CStr(lBankType) & ","
        GetUpdateSQL = GetUpdateSQL & "CdtDbtType=" & CStr(lCdtDbtType) & ","
        GetUpdateSQL = GetUpdateSQL & "CdtDbtObjectNo='" & G_objService.SB_FormatSQLString(strCdtDbtObjectNo) & "',"
        GetUpdateSQL = GetUpdateSQL & "CdtDbtObjectName='" & G_objService.SB_FormatSQLString(strCdtDbtObjectName) & "',"
        GetUpdateSQL = GetUpdateSQL & "BankDate='" & Format(dtBankDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetUpdateSQL = GetUpdateSQL & "BankCurrency=" & CStr(lBankCurrency) & ","
        GetUpdateSQL = GetUpdateSQL & "BankAmount=" & CStr(dBankAmount) & ","
        GetUpdateSQL = GetUpdateSQL & "BankNo='" & G_objService.SB_FormatSQLString(strBankNo) & "',"
        GetUpdateSQL = GetUpdateSQL & "BankName='" & G_objService.SB_FormatSQLString(strBankName) & "',"
        GetUpdateSQL = GetUpdateSQL & "FeeCurrency=" & CStr(lFeeCurrency) & ","
        GetUpdateSQL = GetUpdateSQL & "FeeAmount=" & CStr(dFeeAmount) & ","
        GetUpdateSQL = GetUpdateSQL & "FeeBankNo='" & G_objService.SB_FormatSQLString(strFeeBankNo) & "',"
        GetUpdateSQL = GetUpdateSQL & "FeeBankName='" & G_objService.SB_FormatSQLString(strFeeBankName) & "',"
        GetUpdateSQL = GetUpdateSQL & "BankRate=" & CStr(lBankRate) & ","
        GetUpdateSQL = GetUpdateSQL & "SectionNo='" & G_objService.SB_FormatSQLString(strSectionNo) & "',"
        GetUpdateSQL = GetUpdateSQL & "BankRemark='" & G_objService.SB_FormatSQLString(strBankRemark) & "',"
        GetUpdateSQL = GetUpdateSQL & "PostedType=" & CStr(lPostedType) & ","
        GetUpdateSQL = GetUpdateSQL & "BankNumber='" & G_objService.SB_FormatSQLString(strBankNumber) & "',"
        GetUpdateSQL = GetUpdateSQL & "AccountRemark='" & G_objService.SB_FormatSQLString(strAccountRemark) & "',"
        GetUpdateSQL = GetUpdateSQL & "DepartmentNo='" & G_objService.SB_FormatSQLString(strDepartmentNo) & "',"
        GetUpdateSQL = GetUpdateSQL & "OverFeeAmount=" & CStr(dOverFeeAmount) & ","
        GetUpdateSQL = GetUpdateSQL & "BankCashCode='" & G_objService.SB_FormatSQLString(strBankCashCode) & "',"
        GetUpdateSQL = GetUpdateSQL & "CustomerCode='" & G_objService.SB_FormatSQLString(strCustomerCode) & "',"
        GetUpdateSQL = GetUpdateSQL & "CodeType=" & CStr(lCodeType) & ","
        GetUpdateSQL = GetUpdateSQL & "OrderBillID=" & CStr(lOrderBillID) & ","
        GetUpdateSQL = GetUpdateSQL & "SettledType=" & CStr(lSettledType) & ","
        GetUpdateSQL = GetUpdateSQL & "SubVoucherCode='" & G_objService.SB_FormatSQLString(strSubVoucherCode) & "',"
        GetUpdateSQL = GetUpdateSQL & "OppositeBank='" & G_objService.SB_FormatSQLString(strOppositeBank) & "',"
        GetUpdateSQL = GetUpdateSQL & "OppositeBankAccount='" & G_objService.SB_FormatSQLString(strOppositeBankAccount) & "',"
        GetUpdateSQL = GetUpdateSQL & "FrmType=" & CStr(lFrmType) & ","
        GetUpdateSQL = GetUpdateSQL & "DeleteFlag=" & CStr(lDeleteFlag) & ","
        GetUpdateSQL = GetUpdateSQL & "DeletePsnNo='" & G_objService.SB_FormatSQLString(strDeletePsnNo) & "',"
        GetUpdateSQL = GetUpdateSQL & "DeleteDate='" & Format(dtDeleteDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetUpdateSQL = GetUpdateSQL & "VoucherID=" & CStr(lVoucherID) & ","
        GetUpdateSQL = GetUpdateSQL & "PostedFlag=" & CStr(lPostedFlag) & ","
        GetUpdateSQL = GetUpdateSQL & "PostedPersonNo='" & G_objService.SB_FormatSQLString(strPostedPersonNo) & "',"
        GetUpdateSQL = GetUpdateSQL & "PostedDate='" & Format(dtPostedDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetUpdateSQL = GetUpdateSQL & "BankAccount='" & G_objService.SB_FormatSQLString(strBankAccount) & "',"
        GetUpdateSQL = GetUpdateSQL & "OccupyAmount=" & CStr(dOccupyAmount) & ","
        GetUpdateSQL = GetUpdateSQL & "Begindate='" & Format(dtBegindate, "yyyy-MM-dd HH:mm:ss") & "',"
        ' The last assignment carries no trailing comma. The WHERE clause is appended after it
        ' with its own leading space.
        GetUpdateSQL = GetUpdateSQL & "EffectFlag=" & CStr(lEffectFlag) & ""

        GetUpdateSQL = GetUpdateSQL & " Where BankCashID=" & CStr(lBankCashID)

    End Function
    ''' <summary>
    ''' Builds an INSERT that lists every column except BankCashID, whose new value comes back from
    ''' DB_GetInsertID in SaveToDB. The column list and the value list are separate blocks, so a
    ''' column added or moved must keep the same position in both or values land in the wrong
    ''' columns.
    ''' </summary>
    Friend Function GetInsertSQL() As String

        GetInsertSQL = "Insert Into FinBankCash ("

        GetInsertSQL = GetInsertSQL & "MakingDate,"
        GetInsertSQL = GetInsertSQL & "MakingPersonNo,"
        GetInsertSQL = GetInsertSQL & "LatestDate,"
        GetInsertSQL = GetInsertSQL & "LatestPersonNo,"
        GetInsertSQL = GetInsertSQL & "BankType,"
        GetInsertSQL = GetInsertSQL & "CdtDbtType,"
        GetInsertSQL = GetInsertSQL & "CdtDbtObjectNo,"
        GetInsertSQL = GetInsertSQL & "CdtDbtObjectName,"
        GetInsertSQL = GetInsertSQL & "BankDate,"
        GetInsertSQL = GetInsertSQL & "BankCurrency,"
        GetInsertSQL = GetInsertSQL & "BankAmount,"
        GetInsertSQL = GetInsertSQL & "BankNo,"
        GetInsertSQL = GetInsertSQL & "BankName,"
        GetInsertSQL = GetInsertSQL & "FeeCurrency,"
        GetInsertSQL = GetInsertSQL & "FeeAmount,"
        GetInsertSQL = GetInsertSQL & "FeeBankNo,"
        GetInsertSQL = GetInsertSQL & "FeeBankName,"
        GetInsertSQL = GetInsertSQL & "BankRate,"
        GetInsertSQL = GetInsertSQL & "SectionNo,"
        GetInsertSQL = GetInsertSQL & "BankRemark,"
        GetInsertSQL = GetInsertSQL & "PostedType,"
        GetInsertSQL = GetInsertSQL & "BankNumber,"
        GetInsertSQL = GetInsertSQL & "AccountRemark,"
        GetInsertSQL = GetInsertSQL & "DepartmentNo,"
        GetInsertSQL = GetInsertSQL & "OverFeeAmount,"
        GetInsertSQL = GetInsertSQL & "BankCashCode,"
        GetInsertSQL = GetInsertSQL & "CustomerCode,"
        GetInsertSQL = GetInsertSQL & "CodeType,"
        GetInsertSQL = GetInsertSQL & "OrderBillID,"
        GetInsertSQL = GetInsertSQL & "SettledType,"
        GetInsertSQL = GetInsertSQL & "SubVoucherCode,"
        GetInsertSQL = GetInsertSQL & "OppositeBank,"
        GetInsertSQL = GetInsertSQL & "OppositeBankAccount,"
        GetInsertSQL = GetInsertSQL & "FrmType,"
        GetInsertSQL = GetInsertSQL & "DeleteFlag,"
        GetInsertSQL = GetInsertSQL & "DeletePsnNo,"
        GetInsertSQL = GetInsertSQL & "DeleteDate,"
        GetInsertSQL = GetInsertSQL & "VoucherID,"
        GetInsertSQL = GetInsertSQL & "PostedFlag,"
        GetInsertSQL = GetInsertSQL & "PostedPersonNo,"
        GetInsertSQL = GetInsertSQL & "PostedDate,"
        GetInsertSQL = GetInsertSQL & "BankAccount,"
        GetInsertSQL = GetInsertSQL & "OccupyAmount,"
        GetInsertSQL = GetInsertSQL & "Begindate,"
        GetInsertSQL = GetInsertSQL & "EffectFlag"

        ' The 44 column names end here, and the value list below supplies exactly one value per
        ' name in the same order.
        GetInsertSQL = GetInsertSQL & ") Values("

        GetInsertSQL = GetInsertSQL & "'" & Format(dtMakingDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strMakingPersonNo) & "',"
        GetInsertSQL = GetInsertSQL & "'" & Format(dtLatestDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strLatestPersonNo) & "',"
        ' Numbers are concatenated bare through VB's implicit conversion to String, which gives
        ' the same text as CStr in GetUpdateSQL. A cleared type field, for example, is written as
        ' 0.
        GetInsertSQL = GetInsertSQL & lBankType & ","
        GetInsertSQL = GetInsertSQL & lCdtDbtType & ","
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strCdtDbtObjectNo) & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strCdtDbtObjectName) & "',"
        GetInsertSQL = GetInsertSQL & "'" & Format(dtBankDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetInsertSQL = GetInsertSQL & lBankCurrency & ","
        GetInsertSQL = GetInsertSQL & dBankAmount & ","
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strBankNo) & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strBankName) & "',"
        GetInsertSQL = GetInsertSQL & lFeeCurrency & ","
        GetInsertSQL = GetInsertSQL & dFeeAmount & ","
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strFeeBankNo) & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strFeeBankName) & "',"
        GetInsertSQL = GetInsertSQL & lBankRate & ","
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strSectionNo) & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strBankRemark) & "',"
        GetInsertSQL = GetInsertSQL & lPostedType & ","
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strBankNumber) & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strAccountRemark) & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strDepartmentNo) & "',"
        GetInsertSQL = GetInsertSQL & dOverFeeAmount & ","
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strBankCashCode) & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strCustomerCode) & "',"
        GetInsertSQL = GetInsertSQL & lCodeType & ","
        GetInsertSQL = GetInsertSQL & lOrderBillID & ","
        GetInsertSQL = GetInsertSQL & lSettledType & ","
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strSubVoucherCode) & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strOppositeBank) & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strOppositeBankAccount) & "',"
        GetInsertSQL = GetInsertSQL & lFrmType & ","
        GetInsertSQL = GetInsertSQL & lDeleteFlag & ","
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strDeletePsnNo) & "',"
        GetInsertSQL = GetInsertSQL & "'" & Format(dtDeleteDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetInsertSQL = GetInsertSQL & lVoucherID & ","
        GetInsertSQL = GetInsertSQL & lPostedFlag & ","
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strPostedPersonNo) & "',"
        GetInsertSQL = GetInsertSQL & "'" & Format(dtPostedDate, "yyyy-MM-dd HH:mm:ss") & "',"
        GetInsertSQL = GetInsertSQL & "'" & G_objService.SB_FormatSQLString(strBankAccount) & "',"
        GetInsertSQL = GetInsertSQL & dOccupyAmount & ","
        GetInsertSQL = GetInsertSQL & "'" & Format(dtBegindate, "yyyy-MM-dd HH:mm:ss") & "',"
        ' EffectFlag's value closes the list with no comma, matching the column name that closes
        ' the list above.
        GetInsertSQL = GetInsertSQL & lEffectFlag & ""

        GetInsertSQL = GetInsertSQL & ")"

    End Function

    ''' <summary>
    ''' Resets the object to an unsaved blank state: status SysObjNew; BankCashID, OrderBillID and
    ''' VoucherID -1; other integers and amounts 0; strings empty; dates 1900-01-01. ErrorMessage is
    ''' not cleared. The fields are assigned directly, so ChangeObjStatus never runs.
    ''' </summary>
    Public Sub ClearData(Optional ByVal bCopy As Boolean = False)

        ' The status is reset first, so a failed LoadFromDB or a successful Delete leaves an
        ' object that SaveToDB would insert.
        lObjStatus = SysObjStatusConstants.SysObjNew

        lBankCashID = -1
        dtMakingDate = CDate("1900-01-01")
        strMakingPersonNo = ""
        dtLatestDate = CDate("1900-01-01")
        strLatestPersonNo = ""
        lBankType = 0
        lCdtDbtType = 0
        strCdtDbtObjectNo = ""
        strCdtDbtObjectName = ""
        dtBankDate = CDate("1900-01-01")
        lBankCurrency = 0
        dBankAmount = 0
        strBankNo = ""
        strBankName = ""
        lFeeCurrency = 0
        dFeeAmount = 0
        strFeeBankNo = ""
        strFeeBankName = ""
        lBankRate = 0
        strSectionNo = ""
        strBankRemark = ""
        lPostedType = 0
        strBankNumber = ""
        strAccountRemark = ""
        strDepartmentNo = ""
        dOverFeeAmount = 0
        strBankCashCode = ""
        strCustomerCode = ""
        lCodeType = 0
        lOrderBillID = -1
        lSettledType = 0
        strSubVoucherCode = ""
        strOppositeBank = ""
        strOppositeBankAccount = ""
        lFrmType = 0
        lDeleteFlag = 0
        strDeletePsnNo = ""
        dtDeleteDate = CDate("1900-01-01")
        lVoucherID = -1
        lPostedFlag = 0
        strPostedPersonNo = ""
        dtPostedDate = CDate("1900-01-01")
        strBankAccount = ""
        dOccupyAmount = 0
        dtBegindate = CDate("1900-01-01")
        lEffectFlag = 0

    End Sub
    ''' <summary>
    ''' The constructor's only step. It delegates to ClearData, so a new object and a cleared object
    ''' start from the same defaults.
    ''' </summary>
    Private Sub SetDefaultNew()
        ClearData()
    End Sub
    ''' <summary>
    ''' Only SysObjFullLoad changes, to SysObjUpdate. A new object stays SysObjNew so SaveToDB still
    ''' inserts it, an updated one stays SysObjUpdate, and SysObjNull is left as is so SaveToDB
    ''' still rejects it.
    ''' </summary>
    Private Sub ChangeObjStatus()

        Select Case lObjStatus
            Case SysObjStatusConstants.SysObjNew
            Case SysObjStatusConstants.SysObjUpdate
            Case SysObjStatusConstants.SysObjFullLoad
                ' This is the only transition triggered by a setter. Editing any column of a
                ' loaded row makes the next SaveToDB send a full UPDATE of every column.
                lObjStatus = SysObjStatusConstants.SysObjUpdate
            Case SysObjStatusConstants.SysObjNull
        End Select

    End Sub

End Class
