Imports AWSysBase
Imports AWFMSMainBase
Imports AWFMSMain
Imports AWSvcMain

Partial Public Class FunReport

	'以下为表内所有再集中的数据
	''' <summary>
	''' 展开MTVoBudget
	''' </summary>
	Public Function F_objGetFeeSubjectTreeByMTVoBudget(
		iCoCode As String,
		iCoHold As String,
		iBCoCode As String,
		iBookCode As String,
		iFiscal As String,
		iPrdSeq As String,
		iSeqScope As String) As List(Of clsFinItemTreeEntityVou)

		' Each row of this result drives one entry of the returned list; every lookup below is
		' matched back to these rows by code.
		Dim objSanctionedAmount = PM_RetrieveMTVoBudget(
				iCoCode,
				iCoHold,
				iBCoCode,
				iBookCode,
				iFiscal,
				iPrdSeq,
				iSeqScope)

		' Only iCoHold and iBCoCode are passed, so the account names come from this holding and
		' book company rather than from iCoCode.
		Dim objMTFinItem = PM_RetrieveMTFinItemInUse(
			iCoHold,
			iBCoCode)

		Dim objFinItemList = From _row1 In objSanctionedAmount
							 Where G_objService.SB_MyTrim(_row1!FinItemNo) <> ""
							 Select G_objService.SB_MyTrim(_row1!FinItemNo)

		' The query is lazy and runs when the retrieval below reads it; codes that are blank after
		' trimming are left out, and a code is repeated for each row that carries it, since no
		' Distinct is applied.
		Dim objFinItemDepartmentList = From _row1 In objSanctionedAmount
									   Where G_objService.SB_MyTrim(_row1!VouDepartment) <> ""
									   Select G_objService.SB_MyTrim(_row1!VouDepartment)

		' Section codes are read from the VouSession column and later matched against SectionNo.
		Dim objFinItemSessionList = From _row1 In objSanctionedAmount
									Where G_objService.SB_MyTrim(_row1!VouSession) <> ""
									Select G_objService.SB_MyTrim(_row1!VouSession)

		' Employee codes are read from the VouUser column and later matched against EmployeeNo.
		Dim objFinItemEmployeList = From _row1 In objSanctionedAmount
									Where G_objService.SB_MyTrim(_row1!VouUser) <> ""
									Select G_objService.SB_MyTrim(_row1!VouUser)

		' Profit centre codes are read from the VouCostObject column and later matched against
		' ProfitCenterNo.
		Dim objFinItemProfitCenterList = From _row1 In objSanctionedAmount
										 Where G_objService.SB_MyTrim(_row1!VouCostObject) <> ""
										 Select G_objService.SB_MyTrim(_row1!VouCostObject)

		' Object codes are read from the VouObject column and later matched against ObjectNo.
		Dim objFinItemObjectList = From _row1 In objSanctionedAmount
								   Where G_objService.SB_MyTrim(_row1!VouObject) <> ""
								   Select G_objService.SB_MyTrim(_row1!VouObject)

		' Currency names are matched on ConstValue through SB_MyVal, not on trimmed text, and the
		' display name is read from Language1.
		Dim objCurrencyType = PM_RetrieveSYCurrencys(
			iCoCode,
			"CurrencyType")
		' Each master-data lookup receives only the codes collected above, so the lookup is
		' limited to codes that actually appear in the rows.
		Dim objMTDepartment = PM_RetrieveMTDepartment(
			iCoCode,
			objFinItemDepartmentList)
		Dim objMTSection = PM_RetrieveMTSection(
			iCoCode,
			objFinItemSessionList)
		Dim objMTEmployye = PM_RetrieveMTEmployee(
			iCoCode,
			objFinItemEmployeList)
		Dim objMTProfitCenter = PM_RetrieveMTProfitCenter(
			iCoCode,
			objFinItemProfitCenterList)
		Dim objMTObject = PM_RetrieveMTObject(
			iCoCode,
			objFinItemObjectList)
		' Project type names are matched on ConstValue through SB_MyVal, the same way as currency,
		' and the display name is read from Language1.
		Dim objFinItemProjectType = PM_RetrieveSYConsts(
			iCoCode,
			"FinItemProjectType")

		'金额|项目|（部门+费用别）或（部门+费用别+员工）

		'科目明细金额与表头金额一致在财务子系统维护展开条件量化指标条件时确保
		'科目明细可按币别，核算项目，内部交易对象，部门影响费用发生额（无论本位币还是原币）

		Dim objMTFinItemAmount = From _row1 In objSanctionedAmount
								 Group Join _row_FinItem In objMTFinItem On G_objService.SB_MyTrim(_row1!FinItemNo) Equals G_objService.SB_MyTrim(_row_FinItem!FinItemNo)
									 Into MTFinItem = Group
								 Group Join _row_CurrencyType In objCurrencyType On G_objService.SB_MyVal(_row1!Currency) Equals G_objService.SB_MyVal(_row_CurrencyType!ConstValue)
									 Into ConstCurrency = Group
								 Group Join _row_Department In objMTDepartment On G_objService.SB_MyTrim(_row1!VouDepartment) Equals G_objService.SB_MyTrim(_row_Department!DepartmentNo)
									 Into MTDepartment = Group
								 Group Join _row_Section In objMTSection On G_objService.SB_MyTrim(_row1!VouSession) Equals G_objService.SB_MyTrim(_row_Section!SectionNo)
									 Into MTSection = Group
								 Group Join _row_Employye In objMTEmployye On G_objService.SB_MyTrim(_row1!VouUser) Equals G_objService.SB_MyTrim(_row_Employye!EmployeeNo)
									 Into MTEmployye = Group
								 Group Join _row_ProfitCenter In objMTProfitCenter On G_objService.SB_MyTrim(_row1!VouCostObject) Equals G_objService.SB_MyTrim(_row_ProfitCenter!ProfitCenterNo)
									 Into MTProfitCenter = Group
								 Group Join _row_Object In objMTObject On G_objService.SB_MyTrim(_row1!VouObject) Equals G_objService.SB_MyTrim(_row_Object!ObjectNo)
									 Into MTObject = Group
								 Group Join _row_FinItemProjectType In objFinItemProjectType On G_objService.SB_MyVal(_row1!VouProject) Equals G_objService.SB_MyVal(_row_FinItemProjectType!ConstValue)
									 Into ConstFinItemProjectType = Group
								 Select
									' Each Group Join works as a left outer join, so every amount
									' row stays. When several lookup rows match, the first one
									' gives the name; when none match, the field is "". For
									' example, an unknown department code produces VouDepartment
									' "". The row field is carried along but is not copied into
									' the entity.
									row = _row1,
									FinItemNo = G_objService.SB_MyTrim(_row1!FinItemNo),
									FinItemName = If(MTFinItem.Count > 0,
										G_objService.SB_MyTrim(MTFinItem(0)!FinItemNameC), ""),
									VouFeeCDType = G_objService.SB_MyVal(_row1!VouFeeCDType),
									VouCherCode = G_objService.SB_MyTrim(_row1!VouCherCode),
									Currency = If(ConstCurrency.Count > 0,
										G_objService.SB_MyTrim(ConstCurrency(0)!Language1), ""),
									VouDepartment = If(MTDepartment.Count > 0,
										G_objService.SB_MyTrim(MTDepartment(0)!DepartmentNameC), ""),
									VouSession = If(MTSection.Count > 0,
										G_objService.SB_MyTrim(MTSection(0)!SectionNameC), ""),
									VouUser = If(MTEmployye.Count > 0,
										G_objService.SB_MyTrim(MTEmployye(0)!EmployeeNameC), ""),
									VouCostObject = If(MTProfitCenter.Count > 0,
										G_objService.SB_MyTrim(MTProfitCenter(0)!ProfitCenterNameC), ""),
									VouObject = If(MTObject.Count > 0,
										G_objService.SB_MyTrim(MTObject(0)!ObjectNameC), ""),
									VouProject = If(ConstFinItemProjectType.Count > 0,
										G_objService.SB_MyTrim(ConstFinItemProjectType(0)!Language1), "")

		'科目明细金额来源于表头类型房、劳、业、固、促进闸所发生额，只有科目类型必需是折旧、人力、费用、资产才需要维护
		'直接把多个来源表头发生数等于科目编码数，必需在财务子系统维护明细展开条件！！！！！
		Dim objFinItemTree As List(Of clsFinItemTreeEntityVou) = objMTFinItemAmount.Select(Function(x) New clsFinItemTreeEntityVou With {
			.FinItemNo = x.FinItemNo, .FinItemName = x.FinItemName, .VouFeeCDType = x.VouFeeCDType, .VouCherCode = x.VouCherCode,
			.Currency = x.Currency, .VouDepartment = x.VouDepartment, .VouSession = x.VouSession, .VouUser = x.VouUser,
			.VouCostObject = x.VouCostObject, .VouObject = x.VouObject, .VouProject = x.VouProject}).ToList()

		' The list has one entity per row of objSanctionedAmount, in the same order. Rows that
		' share an account are not merged, and no amounts are copied into it.
		Return objFinItemTree
	End Function
End Class
