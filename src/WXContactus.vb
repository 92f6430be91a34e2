' Maps one row of the WXContactus table onto private fields, reads it by ContactusID and writes it
' back through INSERT or UPDATE text built here and run by G_objService, which SetService must
' first set to a connected service. The lObjStatus field selects what SaveToDB does: sosDefault
' inserts and takes the new key, sosRecordLoaded updates, and sosRecordUpdated writes nothing.
' Each property setter passes a real change to ChangeLog, stores it, then calls ChangeObjStatus,
' which moves a saved object back to sosRecordLoaded so the next save issues an UPDATE. Failures
' return False, with text in ErrorMessage.
Imports AWSysBase

Public Class WXContactus
	Inherits SysBaseCargo
	''' <summary>
	''' Set to sosRecordLoaded by LoadFromDB and to sosRecordUpdated by a successful SaveToDB.
	''' ClearData and CopyFromDB reset it to sosDefault.
	''' </summary>
	Private lObjStatus As SysConst.SysObjStatusConstants
	''' <summary>
	''' Holds the text of the latest failure. No method clears it, so after a later success it can
	''' still show an older message.
	''' </summary>
	Private strErrorMsg As String
	'Object Property List

	Private strContactusTitle As String
	Private strContactusAddress As String
	Private strContactusTEL As String
	Private strContactusFAX As String
	Private strContactusPIC As String
	Private dtContactusDate As Date
	Private lValidFlag As Integer
	Private strCreator As String
	''' <summary>
	''' -1 means no stored row. It becomes positive after a successful load or insert, and it is the
	''' key that GetUpdateSQL and Delete target.
	''' </summary>
	Private lContactusID As Integer
	Private strItemNameE As String
	Private lintorder As Integer

	''' <summary>
	''' Starts with status sosDefault, ID -1 and date 1900-01-01, so a first SaveToDB inserts.
	''' </summary>
	Sub New()
		SetDefaultNew()
	End Sub
	''' <summary>
	''' Service 对象
	''' </summary>
	''' <remarks></remarks>
	Public Function SetService(ByRef objSvc As SysServer) As Boolean
		' On an unconnected service it returns False and keeps whatever service was set before.
		If objSvc.DB_IsConnect Then
			G_objService = objSvc
			Return True
		End If
		Return False
	End Function
	''' <summary>
	''' 对象状态
	''' </summary>
	''' <remarks></remarks>
	Public Property ObjStatus As SysConst.SysObjStatusConstants
		Get
			Return lObjStatus
		End Get
		Set(ByVal Value As SysConst.SysObjStatusConstants)
			' Assigns without logging or checks, so a caller can force SaveToDB onto the insert or
			' the update path.
			If lObjStatus = Value Then
				Return
			End If

			lObjStatus = Value
		End Set
	End Property
	''' <summary>
	''' 错误消息
	''' </summary>
	''' <remarks></remarks>
	Public ReadOnly Property ErrorMessage As String
		Get
			Return strErrorMsg
		End Get
	End Property

	Public Property ContactusTitle As String
		Get
			Return strContactusTitle
		End Get
		Set(ByVal Value As String)
			' An equal value returns early, so nothing is logged and the status stays put.
			' ChangeLog runs before the assignment so it still sees the old value.
			If strContactusTitle = Value Then
				Return
			End If
			ChangeLog("ContactusTitle", strContactusTitle, Value)

			strContactusTitle = Value
			ChangeObjStatus()
		End Set
	End Property

	Public Property ContactusAddress As String
		Get
			Return strContactusAddress
		End Get
		Set(ByVal Value As String)
			If strContactusAddress = Value Then
				Return
			End If
			ChangeLog("ContactusAddress", strContactusAddress, Value)

			strContactusAddress = Value
			ChangeObjStatus()
		End Set
	End Property

	Public Property ContactusTEL As String
		Get
			Return strContactusTEL
		End Get
		Set(ByVal Value As String)
			If strContactusTEL = Value Then
				Return
			End If
			ChangeLog("ContactusTEL", strContactusTEL, Value)

			strContactusTEL = Value
			ChangeObjStatus()
		End Set
	End Property

	Public Property ContactusFAX As String
		Get
			Return strContactusFAX
		End Get
		Set(ByVal Value As String)
			If strContactusFAX = Value Then
				Return
			End If
			ChangeLog("ContactusFAX", strContactusFAX, Value)

			strContactusFAX = Value
			ChangeObjStatus()
		End Set
	End Property

	Public Property ContactusPIC As String
		Get
			Return strContactusPIC
		End Get
		Set(ByVal Value As String)
			If strContactusPIC = Value Then
				Return
			End If
			ChangeLog("ContactusPIC", strContactusPIC, Value)

			strContactusPIC = Value
			ChangeObjStatus()
		End Set
	End Property

	Public Property ContactusDate As Date
		Get
			Return dtContactusDate
		End Get
		Set(ByVal Value As Date)
			If dtContactusDate = Value Then
				Return
			End If
			' CStr formats both dates with the current culture, unlike the fixed pattern used in
			' the SQL.
			ChangeLog("ContactusDate", CStr(dtContactusDate), CStr(Value))

			dtContactusDate = Value
			ChangeObjStatus()
		End Set
	End Property

	Public Property ValidFlag As Integer
		Get
			Return lValidFlag
		End Get
		Set(ByVal Value As Integer)
			If lValidFlag = Value Then
				Return
			End If
			ChangeLog("ValidFlag", CStr(lValidFlag), CStr(Value))

			lValidFlag = Value
			ChangeObjStatus()
		End Set
	End Property

	Public Property Creator As String
		Get
			Return strCreator
		End Get
		Set(ByVal Value As String)
			If strCreator = Value Then
				Return
			End If
			ChangeLog("Creator", strCreator, Value)

			strCreator = Value
			ChangeObjStatus()
		End Set
	End Property

	Public Property ContactusID As Integer
		Get
			Return lContactusID
		End Get
		Set(ByVal Value As Integer)
			' Skips the equality check, ChangeLog and ChangeObjStatus. Changing it on a loaded
			' object retargets the row that UPDATE and Delete affect.
			lContactusID = Value
		End Set
	End Property

	Public Property ItemNameE As String
		Get
			Return strItemNameE
		End Get
		Set(ByVal Value As String)
			If strItemNameE = Value Then
				Return
			End If
			ChangeLog("ItemNameE", strItemNameE, Value)

			strItemNameE = Value
			ChangeObjStatus()
		End Set
	End Property

	Public Property intorder As Integer
		Get
			Return lintorder
		End Get
		Set(ByVal Value As Integer)
			If lintorder = Value Then
				Return
			End If
			ChangeLog("intorder", CStr(lintorder), CStr(Value))

			lintorder = Value
			ChangeObjStatus()
		End Set
	End Property

	''' <summary>
	''' 从数据库加载数据
	''' </summary>
	''' <param name="lKey"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function LoadFromDB(Optional ByVal lKey As Integer = -1) As Boolean
		' The default -1 means "use the current ID". A fresh object (ID -1) calling LoadFromDB()
		' returns False with its fields untouched.
		If lKey < 0 Then
			lKey = lContactusID
		End If
		If lKey < 0 Then
			Return False
		End If

		If LoadDataFromDB(lKey) Then
			lContactusID = lKey
			lObjStatus = SysConst.SysObjStatusConstants.sosRecordLoaded
			Return True
		Else
			' A failed read wipes every field, including unsaved edits, and leaves ID -1 and
			' status sosDefault.
			ClearData()
			Return False
		End If
	End Function

	''' <summary>
	''' 从数据库加载数据，并将主键设定为新增
	''' </summary>
	''' <param name="lKey"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function CopyFromDB(Optional ByVal lKey As Integer = -1) As Boolean
		If lKey < 0 Then
			lKey = lContactusID
		End If
		If lKey < 0 Then
			Return False
		End If

		' The object was just saved with this key, so its fields already match the row. It only
		' drops back to sosDefault, and the next SaveToDB overwrites the ID with the key of the
		' new row.
		If lKey = lContactusID And lObjStatus = SysConst.SysObjStatusConstants.sosRecordUpdated Then
			lObjStatus = SysConst.SysObjStatusConstants.sosDefault
			Return True
		End If

		' If the load fails, LoadFromDB has already cleared this object. On success the key is
		' dropped so the copied values are saved as a new row.
		If LoadFromDB(lKey) Then
			lContactusID = -1

			lObjStatus = SysConst.SysObjStatusConstants.sosDefault
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' 将该对像的属性数据更新到数据库
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function SaveToDB() As Boolean
		Dim strSQL As String = String.Empty
		Try
			Select Case lObjStatus
				Case SysConst.SysObjStatusConstants.sosDefault
					strSQL = GetInsertSQL()
					' ContactusID is left out of the INSERT, and the key the database gives the
					' new row is read back here.
					lContactusID = G_objService.DB_GetInsertID(strSQL, False)
					' A result of 0 or less stays in lContactusID and the status stays sosDefault,
					' so another SaveToDB attempts the INSERT again.
					If lContactusID > 0 Then
						lObjStatus = SysConst.SysObjStatusConstants.sosRecordUpdated
						Return True
					Else
						strErrorMsg = "新增数据错误!"
						Return False
					End If
				Case SysConst.SysObjStatusConstants.sosRecordLoaded
					strSQL = GetUpdateSQL()
					If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
						lObjStatus = SysConst.SysObjStatusConstants.sosRecordUpdated
						Return True
					Else
						strErrorMsg = "更新数据错误!"
						Return False
					End If
				' Nothing changed since the last save, because any setter change would have moved
				' the status back to sosRecordLoaded.
				Case SysConst.SysObjStatusConstants.sosRecordUpdated
					Return True
				' Catches sosRecordUpdatedNotExec and any other status.
				Case Else
					strErrorMsg = "当前对象状态错误!"
					Return False
			End Select
		Catch ex As Exception
			strErrorMsg = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' 删除数据库中数据，lKey=-1删除对象中主意定键值记录
	''' </summary>
	''' <param name="lKey"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function Delete(Optional ByVal lKey As Integer = -1) As Boolean
		Dim strSQL As String = String.Empty

		' A negative argument falls back to this object's key. If that key is also negative (for
		' example -1 after ClearData), the call fails with no SQL run.
		If lKey < 0 Then lKey = lContactusID
		If lKey < 0 Then

			strErrorMsg = "请输入删除编号!"
			Return False
		End If
		' Loading first makes a missing row fail before the DELETE runs. The object's own row
		' overwrites any unsaved edits with the stored values; another key's row is read into a
		' copy, so a failed DELETE leaves this object's fields as they were.
		If If(lKey = lContactusID, Me, CType(MemberwiseClone(), WXContactus)).LoadDataFromDB(lKey) = False Then
			strErrorMsg = "LoadDataFromDB错误!"
			Return False
		End If

		' lKey is an Integer, so only digits and a possible minus sign are appended.
		strSQL = "Delete From WXContactus Where ContactusID= " & lKey
		Try
			If G_objService.DB_ExecUpdateSQL(strSQL, False) Then
				lObjStatus = SysConst.SysObjStatusConstants.sosDefault
				' Clears this object even when lKey named a different row.
				ClearData()
				Return True
			Else
				strErrorMsg = "删除数据错误!"
				Return False
			End If
		Catch ex As Exception
			strErrorMsg = ex.Message
			Return False
		End Try
	End Function

	Private Function LoadDataFromDB(ByVal lKey As Integer) As Boolean
		Dim rsData As DataTable

		Try
			' Only the first returned row is read. A missing table or an empty result both give
			' False without touching any field.
			rsData = G_objService.DB_ExecSelectSQLTable("Select * From WXContactus Where ContactusID= " & lKey, False)
			If rsData Is Nothing Then
				Return False
			Else
				If rsData.Rows.Count = 0 Then
					Return False
				End If
			End If

			' All string columns go through SB_MyTrim, the date through DB_MyDate, and the integer
			' columns through SB_MyVal and CInt.
			strContactusTitle = G_objService.SB_MyTrim((rsData.Rows(0).Item("ContactusTitle")))
			strContactusAddress = G_objService.SB_MyTrim((rsData.Rows(0).Item("ContactusAddress")))
			strContactusTEL = G_objService.SB_MyTrim((rsData.Rows(0).Item("ContactusTEL")))
			strContactusFAX = G_objService.SB_MyTrim((rsData.Rows(0).Item("ContactusFAX")))
			strContactusPIC = G_objService.SB_MyTrim((rsData.Rows(0).Item("ContactusPIC")))
			dtContactusDate = G_objService.DB_MyDate(rsData.Rows(0).Item("ContactusDate"))
			lValidFlag = CInt(G_objService.SB_MyVal(rsData.Rows(0).Item("ValidFlag")))
			strCreator = G_objService.SB_MyTrim((rsData.Rows(0).Item("Creator")))
			strItemNameE = G_objService.SB_MyTrim((rsData.Rows(0).Item("ItemNameE")))
			lintorder = CInt(G_objService.SB_MyVal(rsData.Rows(0).Item("intorder")))

			Return True
		Catch ex As Exception
			G_objService.Sys_WriteDebug("WXContactus.LoadDataFromDB", ex.Message)
			Return False
		End Try
	End Function

	''' <summary>
	''' 得到当前对象的Update语句
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetUpdateSQL() As String
		Dim strSQL As String

		' Text values go through SB_FormatSQLString inside quotes. The date uses a fixed 24-hour
		' pattern, and integers are left unquoted. For example, with ValidFlag 1, intorder 5 and
		' ID 12 the text ends "ValidFlag =1,...intorder =5 Where ContactusID =12".
		strSQL = "Update WXContactus Set "

		strSQL = strSQL & "ContactusTitle ='" & G_objService.SB_FormatSQLString(strContactusTitle) & "',"
		strSQL = strSQL & "ContactusAddress ='" & G_objService.SB_FormatSQLString(strContactusAddress) & "',"
		strSQL = strSQL & "ContactusTEL ='" & G_objService.SB_FormatSQLString(strContactusTEL) & "',"
		strSQL = strSQL & "ContactusFAX ='" & G_objService.SB_FormatSQLString(strContactusFAX) & "',"
		strSQL = strSQL & "ContactusPIC ='" & G_objService.SB_FormatSQLString(strContactusPIC) & "',"
		strSQL = strSQL & "ContactusDate ='" & Format(dtContactusDate, "yyyy-MM-dd HH:mm:ss") & "',"
		strSQL = strSQL & "ValidFlag =" & CStr(lValidFlag) & ","
		strSQL = strSQL & "Creator ='" & G_objService.SB_FormatSQLString(strCreator) & "',"
		strSQL = strSQL & "ItemNameE ='" & G_objService.SB_FormatSQLString(strItemNameE) & "',"
		strSQL = strSQL & "intorder =" & CStr(lintorder) & ""
		' Uses the current key as is. On an object with ID -1 the WHERE clause matches ID -1.
		strSQL = strSQL & " Where ContactusID =" & CStr(lContactusID)

		Return strSQL
	End Function

	Public Function GetInsertSQL() As String
		Dim strSQL As String

		' The column list and the value list must stay in the same order, because values are
		' matched to columns by position.
		strSQL = "Insert Into WXContactus ("
		strSQL &= "ContactusTitle,"
		strSQL &= "ContactusAddress,"
		strSQL &= "ContactusTEL,"
		strSQL &= "ContactusFAX,"
		strSQL &= "ContactusPIC,"
		strSQL &= "ContactusDate,"
		strSQL &= "ValidFlag,"
		strSQL &= "Creator,"
		strSQL &= "ItemNameE,"
		strSQL &= "intorder"
		strSQL &= ") Values("

		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactusTitle) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactusAddress) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactusTEL) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactusFAX) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strContactusPIC) & "',"
		' An unset date is written as 1900-01-01 00:00:00, the default from ClearData.
		strSQL = strSQL & "'" & Format(dtContactusDate, "yyyy-MM-dd HH:mm:ss") & "',"
		strSQL = strSQL & CStr(lValidFlag) & ","
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strCreator) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strItemNameE) & "',"
		strSQL = strSQL & CStr(lintorder) & ""
		strSQL &= ")"
		Return strSQL
	End Function

	''' <summary>
	''' 初始化对象属性
	''' </summary>
	''' <remarks></remarks>
	Public Sub ClearData(Optional ByVal bCopy As Boolean = False)
		' Resetting the status to sosDefault together with ID -1 makes the next SaveToDB insert a
		' new row.
		lObjStatus = SysConst.SysObjStatusConstants.sosDefault

		strContactusTitle = ""
		strContactusAddress = ""
		strContactusTEL = ""
		strContactusFAX = ""
		strContactusPIC = ""
		dtContactusDate = CDate("1900-01-01")
		lValidFlag = 0
		strCreator = ""
		lContactusID = -1
		strItemNameE = ""
		lintorder = 0

	End Sub

	''' <summary>
	''' 设置当前的默认参数
	''' </summary>
	''' <remarks></remarks>
	Private Sub SetDefaultNew()
		Me.ClearData()

	End Sub

	''' <summary>
	''' 改变对象状态
	''' </summary>
	''' <remarks></remarks>
	Private Sub ChangeObjStatus()
		' Only sosRecordUpdated changes, becoming sosRecordLoaded so the edit is written by
		' UPDATE. sosDefault stays, so an unsaved new object still inserts.
		Select Case lObjStatus
			Case SysConst.SysObjStatusConstants.sosDefault

			Case SysConst.SysObjStatusConstants.sosRecordLoaded

			Case SysConst.SysObjStatusConstants.sosRecordUpdated
				lObjStatus = SysConst.SysObjStatusConstants.sosRecordLoaded
			Case SysConst.SysObjStatusConstants.sosRecordUpdatedNotExec

		End Select
	End Sub

	Private Sub ChangeLog(ByVal strCode As String, ByVal strOldVal As String, ByVal strNewVal As String)
		' Objects with no stored row (ID 0 or less) log nothing, so edits made before the first
		' save go unrecorded.
		If lContactusID <= 0 Then
			Return
		End If
		Dim blCode As String = G_objService.DB_GetSystemValue(30001)
		' A plain substring test on the setting text, so a field is logged whenever its name
		' appears anywhere in that text.
		If blCode.Contains(strCode) Then
			' The old and new values are written as two separate debug entries, in that order.
			G_objService.Sys_WriteDebug("blCodeOld", strOldVal)
			G_objService.Sys_WriteDebug("blCodeNew", strNewVal)
		End If
	End Sub

End Class
