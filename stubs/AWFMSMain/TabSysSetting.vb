' Stand-in for the maker's AWFMSMain.TabSysSetting: the business codes of the freight tables.
' Flags are 0 no / 1 yes; CreditDebit 0 payable / 1 receivable. Values that the library's own SQL
' shows are taken from it (AccountType 4, the collect-and-pay type its profit queries leave out;
' AirSeaType 3, ImExType 6); CheckNoteType_DSDF is the receivable check type 0 that the notes made
' for it are recalculated as.
Namespace AWFMSMain

    Public Class TabSysSetting

        Public Enum EnumCheckFlag
            CheckFlag_No = 0
            CheckFlag_Yes = 1
        End Enum

        Public Enum EnumConfirmFlag
            ConfirmFlag_No = 0
            ConfirmFlag_Yes = 1
        End Enum

        Public Enum EnumPrintFlag
            PrintFlag_No = 0
            PrintFlag_Yes = 1
        End Enum

        Public Enum EnumOverFlag
            OverFlag_No = 0
            OverFlag_Yes = 1
        End Enum

        Public Enum EnumFinOverFlag
            FinOverFlag_No = 0
            FinOverFlag_Yes = 1
        End Enum

        Public Enum EnumFinCloseFlag
            FinCloseFlag_No = 0
            FinCloseFlag_Yes = 1
        End Enum

        Public Enum EnumPayFlag
            PayFlag_No = 0
            PayFlag_Part = 1
            PayFlag_All = 2
        End Enum

        Public Enum EnumVOverFlag
            VOverFlag_No = 0
            VOverFlag_Yes = 1
        End Enum

        Public Enum EnumCreditDebit
            CreditDebitType_Credit = 0
            CreditDebitType_Debit = 1
        End Enum

        Public Enum EnumAccountType
            AccountType_Normal = 0
            AccountType_DSDF = 4
        End Enum

        Public Enum EnumAirSeaType
            AirSeaType_Sea = 0
            AirSeaType_Air = 1
            AirSeaType_Other = 3
        End Enum

        Public Enum EnumImExType
            ImExType_Export = 0
            ImExType_Import = 1
            ImExType_Other = 6
        End Enum

        ''' <summary>Bill status events; 5 is the bill finished.</summary>
        Public Enum EnumStatusHBill
            ZPEvent5 = 5
            ZBEvent5 = 5
        End Enum

        Public Enum EnumTaxRate
            TaxRate_Ohter = 0
            TaxRate_6 = 6
        End Enum

        Public Enum EnumInnerType
            Normal = 0
            DSDF = 300
        End Enum

        Public Enum EnumCheckNoteType
            CheckNoteType_DSDF = 0
        End Enum

        Public Enum YesNoType
            No = 0
            Yes = 1
        End Enum

    End Class

End Namespace
