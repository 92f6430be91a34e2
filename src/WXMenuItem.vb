' Maps one row of the WXMenuItem table to an object and keeps an object status that decides what
' SaveToDB sends to the database. A service passed to SetService must be connected before any
' load, save or delete, and every database call here goes through G_objService. LoadFromDB reads a
' row by WXMenuItemID and marks the object loaded. A property setter that changes a value moves a
' loaded object to changed. SaveToDB then inserts a new object, updates a changed one, or does
' nothing for a loaded one. Load, save and delete failures return False and add text to
' ErrorMessage instead of raising.
Imports System
Imports ADODB
Imports System.Data.SqlClient
Imports AWSysBase
Imports AWFMSMainBase
Public Class WXMenuItem
	Inherits SysBaseCargo

	' Local variable(s) to hold property value(s)
	Private lObjStatus As SysConst.SysObjStatusConstants
	''' <summary>
	''' Error handlers append ErrorToString to whatever text is already here; only the assignments
	''' of a fixed message replace it.
	''' </summary>
	Private strErrorMsg As String
	''' <summary>
	''' -1 means no stored row: ClearData sets it, and LoadFromDB, CopyFromDB and Delete treat any
	''' negative key as missing.
	''' </summary>
	Private lWXMenuItemID As Integer
	Private strWXMenuFolderNo As String
	Private strItemName As String
	Private strItemNameE As String
	Private strItemPicURL As String
	Private strItemPicURLList As String
	Private strItemPicURLNote As String
	Private lOrderIdx As Integer
	Private strItemLink As String
	Private lAuthFlag As Integer
	Private litemtype As Integer
	Private lValidFlag As Integer
	Private strItemNote As String
	''' <summary>
	''' Read from and written to the MenuData column, and exposed through the MenuData property.
	''' </summary>
	Private dtCreateDate As Date


	Public Sub New()
		Call SetDefaultNew()
	End Sub


	Public Function SetService(ByRef objSvc As SysServer) As Boolean

		' The service is kept only when it reports a live connection; otherwise the previous
		' G_objService stays in place and False is returned.
		If objSvc.DB_IsConnect Then
			G_objService = objSvc
			Return True
		Else
			Return False
		End If

	End Function


	Public Property ObjStatus() As SysConst.SysObjStatusConstants
		Get
			ObjStatus = lObjStatus
		End Get
		Set(ByVal Value As SysConst.SysObjStatusConstants)
			' The status is assigned with no check of the transition, so setting OBJ_NEW or
			' OBJ_CHANGE makes the next SaveToDB insert or update whether or not any field was
			' edited.
			If lObjStatus <> Value Then
				lObjStatus = Value
			End If

		End Set
	End Property

	Public ReadOnly Property ErrorMessage() As String
		Get
			ErrorMessage = strErrorMsg

		End Get
	End Property


	Public Property WXMenuItemID() As Integer
		Get
			WXMenuItemID = lWXMenuItemID
		End Get
		Set(ByVal Value As Integer)
			' Unlike the other setters this does not call ChangeObjStatus, so on a loaded object
			' the new ID is not saved, while on a changed one the next update targets the new ID.
			lWXMenuItemID = Value
		End Set
	End Property


	Public Property WXMenuFolderNo() As String
		Get
			WXMenuFolderNo = strWXMenuFolderNo
		End Get
		Set(ByVal Value As String)
			' Setters mark the object changed only when the value really differs, so assigning
			' back a loaded value leaves SaveToDB with nothing to write.
			If strWXMenuFolderNo <> Value Then
				strWXMenuFolderNo = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property ItemName() As String
		Get
			ItemName = strItemName
		End Get
		Set(ByVal Value As String)
			If strItemName <> Value Then
				strItemName = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property ItemNameE() As String
		Get
			ItemNameE = strItemNameE
		End Get
		Set(ByVal Value As String)
			If strItemNameE <> Value Then
				strItemNameE = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property ItemPicURL() As String
		Get
			ItemPicURL = strItemPicURL
		End Get
		Set(ByVal Value As String)
			If strItemPicURL <> Value Then
				strItemPicURL = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property ItemPicURLList() As String
		Get
			ItemPicURLList = strItemPicURLList
		End Get
		Set(ByVal Value As String)
			If strItemPicURLList <> Value Then
				strItemPicURLList = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property ItemPicURLNote() As String
		Get
			ItemPicURLNote = strItemPicURLNote
		End Get
		Set(ByVal Value As String)
			If strItemPicURLNote <> Value Then
				strItemPicURLNote = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property OrderIdx() As Integer
		Get
			OrderIdx = lOrderIdx
		End Get
		Set(ByVal Value As Integer)
			If lOrderIdx <> Value Then
				lOrderIdx = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property ItemLink() As String
		Get
			ItemLink = strItemLink
		End Get
		Set(ByVal Value As String)
			If strItemLink <> Value Then
				strItemLink = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property AuthFlag() As Integer
		Get
			AuthFlag = lAuthFlag
		End Get
		Set(ByVal Value As Integer)
			If lAuthFlag <> Value Then
				lAuthFlag = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property itemtype() As Integer
		Get
			itemtype = litemtype
		End Get
		Set(ByVal Value As Integer)
			If litemtype <> Value Then
				litemtype = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property ValidFlag() As Integer
		Get
			ValidFlag = lValidFlag
		End Get
		Set(ByVal Value As Integer)
			If lValidFlag <> Value Then
				lValidFlag = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Property MenuData() As Date
		Get
			MenuData = dtCreateDate
		End Get
		Set(ByVal Value As Date)
			If dtCreateDate <> Value Then
				dtCreateDate = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property


	Public Property ItemNote() As String
		Get
			ItemNote = strItemNote
		End Get
		Set(ByVal Value As String)
			If strItemNote <> Value Then
				strItemNote = Value
				Call ChangeObjStatus()
			End If
		End Set
	End Property

	Public Function LoadFromDB(Optional ByVal lKey As Integer = -1) As Boolean 'ADDKEY 其他参数在ADDVAL
		Dim bolLoadDataOK As Boolean

		On Error GoTo ErrHandle

		' An omitted or negative key falls back to the object's own ID; if that is still -1, as
		' after ClearData, nothing is read.
		If lKey < 0 Then lKey = lWXMenuItemID
		If lKey < 0 Then Return False

		bolLoadDataOK = False

		If G_objService.DB_IsConnect() Then

			' LoadDataFromDB fills the fields but not the ID, so the ID is set here only once the
			' row has been found.
			If LoadDataFromDB(lKey) Then

				lWXMenuItemID = lKey

				bolLoadDataOK = True

			Else

				' A missing row or a read failure jumps to the handler, which clears every field,
				' so a failed load does not leave values from the row it was reading.
				GoTo ErrHandle

			End If

		Else
			strErrorMsg = "没有数据库联结!"
			GoTo ErrHandle
		End If

		' Reached only on success; the object is now loaded, so SaveToDB writes nothing until a
		' setter changes a value.
		lObjStatus = SysConst.SysObjStatusConstants.OBJ_LOAD

		LoadFromDB = bolLoadDataOK

		Exit Function

ErrHandle:
		Call ClearData()
		strErrorMsg = strErrorMsg & ErrorToString()
		Return False
	End Function

	''' <summary>
	''' Prepares a copy for insertion: the status becomes OBJ_NEW so the next SaveToDB inserts a new
	''' row with the same values. Example: with row 7 loaded, CopyFromDB() only switches the status
	''' and leaves the ID at 7 until the insert replaces it, while CopyFromDB(9) loads row 9 and
	''' sets the ID to -1.
	''' </summary>
	Public Function CopyFromDB(Optional ByVal lKey As Integer = -1) As Boolean 'add ADDKEY  其他参数在ADDVAL
		If lKey < 0 Then lKey = lWXMenuItemID
		If lKey < 0 Then
			Return False
		Else
			If lKey = lWXMenuItemID And lObjStatus = SysConst.SysObjStatusConstants.OBJ_LOAD Then
				lObjStatus = SysConst.SysObjStatusConstants.OBJ_NEW
			Else
				If Me.LoadFromDB(lKey) Then
					lWXMenuItemID = -1
					lObjStatus = SysConst.SysObjStatusConstants.OBJ_NEW
					Return True
				Else
					Return False
				End If
			End If
			Return True
		End If
	End Function


	Public Function SaveToDB() As Boolean
		Dim strSQL As String
		Dim bolSaveDataOK As Boolean

		On Error GoTo ErrHandle


		If G_objService.DB_IsConnect() Then

			Select Case lObjStatus
				Case SysConst.SysObjStatusConstants.OBJ_NEW

					strSQL = GetInsertSQL()

					' The insert leaves out WXMenuItemID; the returned value becomes the key and
					' must be positive to count as success, and after a failed insert the ID holds
					' whatever was returned.
					lWXMenuItemID = G_objService.DB_GetInsertID(strSQL, False)

					If lWXMenuItemID > 0 Then
						lObjStatus = SysConst.SysObjStatusConstants.OBJ_LOAD
						bolSaveDataOK = True

					Else
						strErrorMsg = "新增数据错误!"

						GoTo ErrHandle
					End If

				Case SysConst.SysObjStatusConstants.OBJ_CHANGE

					strSQL = GetUpdateSQL()

					' The update is keyed on the current lWXMenuItemID; after it succeeds the
					' object counts as loaded until the next change.
					If G_objService.DB_ExecUpdateSQL(strSQL, False) Then

						lObjStatus = SysConst.SysObjStatusConstants.OBJ_LOAD

						bolSaveDataOK = True
					Else

						strErrorMsg = "更新数据错误!"

						GoTo ErrHandle
					End If

				Case SysConst.SysObjStatusConstants.OBJ_LOAD
					bolSaveDataOK = True

				' OBJ_SERVICED, like any status not listed above, cannot be saved.
				Case Else
					strErrorMsg = "当前对象状态错误!"

					GoTo ErrHandle
			End Select
		Else
			strErrorMsg = "没有数据库联结!"

			GoTo ErrHandle
		End If

		Return bolSaveDataOK

ErrHandle:
		'解错误包进行错误处理
		strErrorMsg = strErrorMsg & ErrorToString()
		Return False

	End Function

	Public Function Delete(Optional ByVal lKey As Integer = -1) As Boolean 'ADDKEY 其他参数在ADDVAL
		Dim strSQL As String
		Dim bolDeleteDataOK As Boolean

		On Error GoTo ErrHandle

		' Uses the same key fallback as LoadFromDB, but a missing key sets a message before
		' returning.
		If lKey < 0 Then lKey = lWXMenuItemID
		If lKey < 0 Then
			Delete = False
			strErrorMsg = "请输入编号!"
			Exit Function
		End If

		' The row must exist before it is deleted. Loading the object's own row also overwrites the
		' fields with the stored row; another key's row is read into a copy.
		If Not If(lKey = lWXMenuItemID, Me, CType(MemberwiseClone(), WXMenuItem)).LoadDataFromDB(lKey) Then
			strErrorMsg = "LoadDataFromDB错误!"
			Return False
		End If

		If G_objService.DB_IsConnect() Then
			strSQL = "Delete From WXMenuItem Where WXMenuItemID= " & CStr(lKey)

			If G_objService.DB_ExecUpdateSQL(strSQL, False) Then

				lObjStatus = SysConst.SysObjStatusConstants.OBJ_NEW

				bolDeleteDataOK = True
			Else

				strErrorMsg = "删除数据错误!"

				GoTo ErrHandle
			End If

			bolDeleteDataOK = True

		Else

			strErrorMsg = "没有数据库联结!"

			GoTo ErrHandle
		End If

		' After any successful delete every field is cleared and the ID reset to -1, even when
		' lKey named a different row than the one this object held.
		ClearData()
		Return bolDeleteDataOK

ErrHandle:
		'解错误包进行错误处理
		strErrorMsg = strErrorMsg & ErrorToString()
		Return False

	End Function

	''' <summary>
	''' Copies one row's columns into the fields without touching the ID or the status, which the
	''' callers set. When no row matches it returns False and leaves the fields as they were.
	''' </summary>
	Private Function LoadDataFromDB(ByVal lKey As Integer) As Boolean

		Dim rsTemp As Recordset
		Dim bolLoadData As Boolean


		On Error GoTo ErrHandle

		rsTemp = G_objService.DB_ExecSelectSQL("Select * From WXMenuItem Where WXMenuItemID= " & CStr(lKey), False)

		If rsTemp.EOF Then
			bolLoadData = False
			LoadDataFromDB = bolLoadData
			rsTemp.Close()
			Exit Function


		Else
			bolLoadData = True

		End If

		strWXMenuFolderNo = G_objService.SB_MyTrim(rsTemp.Fields("WXMenuFolderNo").Value)
		strItemName = G_objService.SB_MyTrim(rsTemp.Fields("ItemName").Value)
		strItemNameE = G_objService.SB_MyTrim(rsTemp.Fields("ItemNameE").Value)
		strItemPicURL = G_objService.SB_MyTrim(rsTemp.Fields("ItemPicURL").Value)
		strItemPicURLList = G_objService.SB_MyTrim(rsTemp.Fields("ItemPicURLList").Value)
		strItemPicURLNote = G_objService.SB_MyTrim(rsTemp.Fields("ItemPicURLNote").Value)
		lOrderIdx = G_objService.SB_MyVal(rsTemp.Fields("OrderIdx").Value)
		strItemLink = G_objService.SB_MyTrim(rsTemp.Fields("ItemLink").Value)
		lAuthFlag = G_objService.SB_MyVal(rsTemp.Fields("AuthFlag").Value)
		litemtype = G_objService.SB_MyVal(rsTemp.Fields("itemtype").Value)
		lValidFlag = G_objService.SB_MyVal(rsTemp.Fields("ValidFlag").Value)
		strItemNote = G_objService.SB_MyTrim(rsTemp.Fields("ItemNote").Value)
		dtCreateDate = G_objService.DB_MyDate(rsTemp.Fields("MenuData").Value)
		rsTemp.Close()
		Return bolLoadData

ErrHandle:
		strErrorMsg = strErrorMsg & ErrorToString()
		' The recordset is closed only if it is open; if the select itself failed, rsTemp is still
		' Nothing.
		If Not rsTemp Is Nothing AndAlso rsTemp.State = ADODB.ObjectStateEnum.adStateOpen Then rsTemp.Close()
		Return False

	End Function


	''' <summary>
	''' Builds a full-row UPDATE from the current fields. Text goes through SB_FormatSQLString
	''' inside quotes, numbers go through CStr without quotes, and the date uses a fixed format.
	''' Example: OrderIdx 3 and ID 12 give "OrderIdx =3," and " Where WXMenuItemID =12".
	''' </summary>
	Public Function GetUpdateSQL() As String


		Dim strSQL As String

		strSQL = "Update WXMenuItem Set "

		strSQL = strSQL & "WXMenuFolderNo ='" & G_objService.SB_FormatSQLString(strWXMenuFolderNo) & "',"
		strSQL = strSQL & "ItemName ='" & G_objService.SB_FormatSQLString(strItemName) & "',"
		strSQL = strSQL & "ItemNameE ='" & G_objService.SB_FormatSQLString(strItemNameE) & "',"
		strSQL = strSQL & "ItemPicURL ='" & G_objService.SB_FormatSQLString(strItemPicURL) & "',"
		strSQL = strSQL & "ItemPicURLList ='" & G_objService.SB_FormatSQLString(strItemPicURLList) & "',"
		strSQL = strSQL & "ItemPicURLNote ='" & G_objService.SB_FormatSQLString(strItemPicURLNote) & "',"
		strSQL = strSQL & "OrderIdx =" & CStr(lOrderIdx) & ","
		strSQL = strSQL & "ItemLink ='" & G_objService.SB_FormatSQLString(strItemLink) & "',"
		strSQL = strSQL & "AuthFlag =" & CStr(lAuthFlag) & ","
		strSQL = strSQL & "itemtype =" & CStr(litemtype) & ","
		strSQL = strSQL & "ValidFlag =" & CStr(lValidFlag) & ","
		strSQL = strSQL & "ItemNote ='" & G_objService.SB_FormatSQLString(strItemNote) & "',"
		' The last set item has no trailing comma, so a column added after it needs a comma put
		' before it.
		strSQL = strSQL & "MenuData ='" & Format(dtCreateDate, "yyyy-MM-dd HH:mm:ss") & "'"

		strSQL = strSQL & " Where WXMenuItemID =" & CStr(lWXMenuItemID)


		Return strSQL


	End Function

	''' <summary>
	''' The column list and the value list are matched by position, and both put MenuData before
	''' ItemNote, so a new column must go at the same position in both lists. WXMenuItemID is not
	''' listed; SaveToDB takes the new key from DB_GetInsertID.
	''' </summary>
	Public Function GetInsertSQL() As String


		Dim strSQL As String
		strSQL = "Insert Into WXMenuItem ("
		strSQL = strSQL & "WXMenuFolderNo,"
		strSQL = strSQL & "ItemName,"
		strSQL = strSQL & "ItemNameE,"
		strSQL = strSQL & "ItemPicURL,"
		strSQL = strSQL & "ItemPicURLList,"
		strSQL = strSQL & "ItemPicURLNote,"
		strSQL = strSQL & "OrderIdx,"
		strSQL = strSQL & "ItemLink,"
		strSQL = strSQL & "AuthFlag,"
		strSQL = strSQL & "itemtype,"
		strSQL = strSQL & "ValidFlag,"
		strSQL = strSQL & "MenuData,"
		strSQL = strSQL & "ItemNote"

		strSQL = strSQL & ") Values("

		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strWXMenuFolderNo) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strItemName) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strItemNameE) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strItemPicURL) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strItemPicURLList) & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strItemPicURLNote) & "',"
		strSQL = strSQL & CStr(lOrderIdx) & ","
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strItemLink) & "',"
		strSQL = strSQL & CStr(lAuthFlag) & ","
		strSQL = strSQL & CStr(litemtype) & ","
		strSQL = strSQL & CStr(lValidFlag) & ","
		strSQL = strSQL & "'" & Format(dtCreateDate, "yyyy-MM-dd HH:mm:ss") & "',"
		strSQL = strSQL & "'" & G_objService.SB_FormatSQLString(strItemNote) & "'"
		strSQL = strSQL & ")"
		Return strSQL


	End Function


	''' <summary>
	''' Restores the state of a fresh object: status OBJ_NEW, ID -1, empty strings and zero numbers.
	''' The constructor, failed loads and successful deletes all rely on it.
	''' </summary>
	Public Sub ClearData(Optional ByVal bCopy As Boolean = False)


		lObjStatus = SysConst.SysObjStatusConstants.OBJ_NEW
		lWXMenuItemID = -1
		strWXMenuFolderNo = ""
		strItemName = ""
		strItemNameE = ""
		strItemPicURL = ""
		strItemPicURLList = ""
		strItemPicURLNote = ""
		lOrderIdx = 0
		strItemLink = ""
		lAuthFlag = 0
		litemtype = 0
		lValidFlag = 0
		strItemNote = ""
		' A string literal converted to Date, which is written to MenuData if the object is
		' inserted without this value being set.
		dtCreateDate = "1900-01-01"
	End Sub

	Private Sub SetDefaultNew()
		Call ClearData()
	End Sub

	''' <summary>
	''' Only OBJ_LOAD moves to OBJ_CHANGE. A new object stays new, so edits made before its first
	''' save still lead to an insert, and OBJ_SERVICED stays as it is, a status SaveToDB rejects.
	''' </summary>
	Private Sub ChangeObjStatus()

		Select Case lObjStatus

			Case SysConst.SysObjStatusConstants.OBJ_NEW

			Case SysConst.SysObjStatusConstants.OBJ_CHANGE

			Case SysConst.SysObjStatusConstants.OBJ_LOAD
				lObjStatus = SysConst.SysObjStatusConstants.OBJ_CHANGE
			Case SysConst.SysObjStatusConstants.OBJ_SERVICED
		End Select


	End Sub

End Class
