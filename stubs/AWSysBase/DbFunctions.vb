' Part of the SysServer stand-in: the database's own scalar functions that the library's SQL calls
' (as dbo.NAME), registered with SQLite under the same name.
Imports Mono.Data.Sqlite

Namespace AWSysBase

    ''' <summary>
    ''' Fun_FMSCheckNote(AccountID, CheckNoteType): the flow code of the live check note of that type
    ''' (0 statement of accounts, 1 payment request) that holds the account; '' when none does.
    ''' </summary>
    <SqliteFunction(Name:="Fun_FMSCheckNote", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class FunFMSCheckNote
        Inherits SqliteFunction

        Public Overrides Function Invoke(args As Object()) As Object
            Dim tab As DataTable = SysServer.QueryTable("select SvcCheckNote.CheckNoteFlowCode from SvcCheckNoteDetail inner join SvcCheckNote on SvcCheckNote.CheckNoteID=SvcCheckNoteDetail.CheckNoteID" &
                " where SvcCheckNoteDetail.AccountID=@p0 and SvcCheckNote.CheckNoteType=@p1 and ifnull(SvcCheckNote.DeleteFlag,0)=0 order by SvcCheckNote.CheckNoteID", {args(0), args(1)})
            If tab.Rows.Count = 0 Then Return ""
            Return tab.Rows(0)(0)
        End Function
    End Class

    ''' <summary>
    ''' FUN_FMSGETEQUALTOCOUNT(HBillID): the house bill's containers in twenty-foot equivalents
    ''' (20GP 1, 40GP and 40HC 2 each, table SvcSea); 0 when it has none.
    ''' </summary>
    <SqliteFunction(Name:="FUN_FMSGETEQUALTOCOUNT", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class FunFMSGetEqualToCount
        Inherits SqliteFunction

        Public Overrides Function Invoke(args As Object()) As Object
            Dim tab As DataTable = SysServer.QueryTable("select ifnull(sum(Con20GPCount + 2 * Con40GPCount + 2 * Con40HCCount), 0) from SvcSea where HBillID=@p0", {args(0)})
            Return tab.Rows(0)(0)
        End Function
    End Class

End Namespace
