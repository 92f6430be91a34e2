' Defines the empty column layout for BMS report rows: one DataTable schema that callers fill with
' finance item descriptors, debit and credit amounts for three periods, and voucher dimension
' codes. The single private function builds a fresh table on each call and returns it without
' rows. It holds no shared state, so it can be called before any data is loaded.
Imports AWFMSMain
Imports AWSysBase
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports AWSysPrevlige
Imports Fennoza.AWSysScript

Partial Public Class FunJournaling
    Inherits AWFMSMainBase.SvcHBill

#Region "BMS(外层收支系统报表) 过账后插入数据到dfinitemvoucheraty_Tmp表"


    ''' <summary>
    ''' 创建BMS 数据集结构
    ''' </summary>
    Private Function _GETReport_BMS_ShowDataStructure() As DataTable
        ' The table gets no name, primary key or unique constraint, so rows for the same FinItemNo
        ' can be added more than once.
        Dim _TableDataList As New DataTable

        ' The 23 columns run as five String descriptors, then twelve Double amounts, then six
        ' String dimension codes. The amounts come in Before, Current and Last groups, and each
        ' group holds a debit pair and a credit pair of FeeAmount and Vou fee values. Because of
        ' the defaults, a row made with NewRow starts with "" and 0 instead of DBNull, so callers
        ' can sum or concatenate fields they never set.
        _TableDataList.Columns.AddRange(New DataColumn() _
                    {
                    New DataColumn() With {.ColumnName = "FinItemLevel", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "FinItemNo", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "FinItemName_C", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "FinItemCDType_C", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "CurrencyType_C", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "FeeAmount_Debit_Before", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "VouDebitFee_Before", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "FeeAmount_Credit_Before", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "VouCreditFee_Before", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "FeeAmount_Debit_Current", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "VouDebitFee_Current", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "FeeAmount_Credit_Current", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "VouCreditFee_Current", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "FeeAmount_Debit_Last", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "VouDebitFee_Last", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "FeeAmount_Credit_Last", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "VouCreditFee_Last", .DataType = GetType(Double), .DefaultValue = 0},
                    New DataColumn() With {.ColumnName = "VouCostCenterNo_C", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "VouObjectNo_C", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "VouDepartmentNo_C", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "VouSessionNo_C", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "VouUserNo_C", .DataType = GetType(String), .DefaultValue = ""},
                    New DataColumn() With {.ColumnName = "FinItemProjectType_C", .DataType = GetType(String), .DefaultValue = ""}
                    })
        _TableDataList.AcceptChanges()

        ' Each call returns a new, unshared instance, so one report's rows never leak into
        ' another's table.
        Return _TableDataList
    End Function

#End Region

End Class
