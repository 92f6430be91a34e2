' Stand-ins for the maker's generated row classes AWFMSMainBase.SvcCheckNote (a check note: a
' statement of accounts, or a payment request) and SvcCheckNoteDetail (one account on a note).
Imports System.ComponentModel

Namespace AWFMSMainBase

    Public Class SvcCheckNote
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcCheckNote", "CheckNoteID")
        End Sub

        Public Property CheckNoteID As Integer
        Public Property CheckNoteFlowCode As String
        Public Property CheckNoteType As Integer
        Public Property CheckStatus As Integer
        Public Property CheckNote As String
        Public Property CheckObjectNo As String
        Public Property CheckContactNo As String
        Public Property CheckContactTel As String
        Public Property CheckContactEmail As String
        Public Property ChkCurrType As Integer
        Public Property ChkExchRate As Decimal
        Public Property ChkCdtDbtType As Integer
        Public Property ChkTotalAmount As Decimal
        Public Property ChkTotalCreditRMB As Decimal
        Public Property ChkTotalDebitRMB As Decimal
        Public Property DepartmentNo As String
        Public Property AirSeaType As Integer
        Public Property ImExType As Integer
        Public Property InnerType As Integer
        Public Property ISFMSFlag As Integer
        Public Property ApplyFlag As Integer
        Public Property ApplyDate As Date
        Public Property ApplyPersonNo As String
        Public Property CheckOverFlag As Integer
        Public Property CheckOverDate As Date
        Public Property CheckOverPersonNo As String
        Public Property PrintFlag As Integer
        Public Property PrintDate As Date
        Public Property PrintPersonNo As String
        Public Property FinishFlag As Integer
        Public Property FinishDate As Date
        Public Property FinishPersonNo As String
        Public Property DeleteFlag As Integer
        Public Property DeleteDate As Date
        Public Property DeletePersonNo As String
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String

    End Class

    Public Class SvcCheckNoteDetail
        Inherits StubTableRow

        Public Sub New()
            MyBase.New("SvcCheckNoteDetail", "CheckNoteDetailID")
        End Sub

        Public Property CheckNoteDetailID As Integer
        <DefaultValue(-1)> Public Property CheckNoteID As Integer
        <DefaultValue(-1)> Public Property AccountID As Integer
        Public Property CurrencyType As Integer
        Public Property ExchRate As Decimal
        Public Property FeeAmount As Decimal
        Public Property MakingDate As Date
        Public Property MakingPersonNo As String

    End Class

End Namespace
