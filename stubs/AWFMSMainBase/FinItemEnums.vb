' Stand-ins for the maker's account-class enums: FinItemType (AWFMSBase.Const_Values) and
' EnumFinItemCDType (AWFMSMainBase), both valued as MTFinItem.FinItemType stores the class:
' 0 assets, 1 liabilities, 2 equity, 3 cost, 4 profit and loss.

Namespace AWFMSBase.Const_Values

    Public Enum FinItemType
        ASSETS = 0
        LIABILITIES = 1
        EQUITY = 2
        COST = 3
        LossANDGain = 4
    End Enum

End Namespace

Namespace AWFMSMainBase

    Public Enum EnumFinItemCDType
        Asset = 0
        Debt = 1
        Equity = 2
        Cost = 3
        ProfitAndLoss = 4
    End Enum

End Namespace
