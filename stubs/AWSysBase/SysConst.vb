' Stand-in for the maker's AWSysBase.SysConst. SysObjStatusConstants carries every name the library
' uses, valued by the role that name plays in the classes that use it:
'   1 new (SaveToDB inserts), 2 loaded and unchanged, 3 changed (SaveToDB updates),
'   4 the state SaveToDB refuses, 5 a second refused state of SvcInvoiceSupplierTB.
Namespace AWSysBase

    Public Class SysConst

        Public Enum SysObjStatusConstants
            SysObjNew = 1
            SysNew = 1
            NEW_OBJ = 1
            sosDefault = 1
            OBJ_NEW = 1
            lObjStatusNew = 1
            SysObjStatus_New = 1
            SysObjStatusDefault = 1
            ObjectStatusNew = 1
            fsoNew = 1
            sysOSAdd = 1
            S0_New = 1
            EnmNew = 1
            New0 = 1
            New1 = 1
            STATUS_NULL = 1
            None = 1
            NewNOData = 1
            lNew = 1

            SysObjFullLoad = 2
            SysLoad = 2
            EXEC_OBJ = 2
            sosRecordUpdated = 2
            OBJ_LOAD = 2
            lObjStatusSaved = 2
            SysObjStatus_Load = 2
            STATUS_READ = 2
            FirstLoad = 2
            Old = 2
            EnmLoaded = 2
            ST_SAVED = 2
            lUnChange = 2

            SysObjUpdate = 3
            SysEdit = 3
            READ_OBJ = 3
            sosRecordLoaded = 3
            OBJ_CHANGE = 3
            lObjStatusLoaded = 3
            SysObjStatus_Modified = 3
            STATUS_EDIT = 3
            ModifiedData = 3
            Changed = 3
            EnmEdited = 3
            lEdited = 3

            SysObjNull = 4
            SysDeleted = 4
            DEL_OBJ = 4
            sosRecordUpdatedNotExec = 4
            OBJ_SERVICED = 4
            lObjStatusDel = 4
            SysObjStatus_Copy = 4
            Afresh = 4
            NewFromCopy = 4
            EnmNull = 4
            lBlank = 4

            EnmNormalEdited = 5
        End Enum

    End Class

End Namespace
