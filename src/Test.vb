' Two collector classes override their bases' hooks with fixed results: TbTest over LibTbCollect
' and Test over LibFinCollect. Their detection hooks return False, Nothing or an empty string.
' Each Transfer step in Test passes one input to CurrentTransfer.TranData and returns TranData's
' Boolean as the step's result. Only the define and period steps build input from base helpers,
' while every other step passes an empty string. For those steps, the outcome depends entirely on
' how TranData treats "".
Imports Core.Common, Core
Imports Core.Enums
Imports Std
Public Class TbTest
    Inherits LibTbCollect
    Protected Overrides Sub Initial()
        ' Adds nothing to the base initialisation.
        MyBase.Initial()
    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing rather than an empty list, so any caller that enumerates the result must
    ''' check for Nothing first.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return Nothing
    End Function

    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Return Nothing
    End Function
End Class


Public Class Test
    Inherits LibFinCollect

    ''' <summary>
    ''' Unlike TbTest, this does not call MyBase.Initial, so the base class's own Initial code does
    ''' not run.
    ''' </summary>
    Protected Overrides Sub Initial()

    End Sub

    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return Nothing
    End Function

    Protected Overrides Function GetAccounts() As List(Of Std.FinRowItem)
        Return Nothing
    End Function

    Protected Overrides Function GetCompanyName() As String
        ' The company name is always empty.
        Return ""
    End Function

    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        ' Years and periods are both returned as Nothing, not as empty lists.
        Return Nothing
    End Function

    '获取核算期间列表
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        Return Nothing
    End Function

    '转换定义信息
    Protected Overrides Function TransferDefine() As Boolean
        ' The define data from the base helper goes straight to TranData, with no check here.
        Return CurrentTransfer.TranData(GetDefineData())
    End Function

    '转换期间
    Protected Overrides Function TransferPeriod() As Boolean
        ' The period input is built for ePeriodType.Account, with the second argument fixed at 0.
        Return CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Account, 0))
    End Function

    '转换项目
    Protected Overrides Function TransferProject() As Boolean
        ' From here on, each Transfer method has the same shape: an empty SQL string is passed to
        ' TranData and its result is returned.
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '转换项目类型
    Protected Overrides Function TransferProjectType() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '转换会计科目
    Protected Overrides Function TransferAccount() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '转换科目余额
    Protected Overrides Function TransferBalance() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '转换科目余额（期初）
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '转换凭证信息
    Protected Overrides Function TransferVoucher() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '进销存类别
    Protected Overrides Function TransferICCate() As Boolean
        ' The inventory steps below follow the same empty-SQL pattern as the ledger steps above.
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '进销存类型
    Protected Overrides Function TransferICType() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '进销存项目
    Protected Overrides Function TransferICItem() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '进销存仓库 
    Protected Overrides Function TransferICStock() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '进销存事务类型
    Protected Overrides Function TransferICBussType() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '进销存期初余额
    Protected Overrides Function TransferICBal() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '进销存流水
    Protected Overrides Function TransferICList() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '进销存采购
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
    '进销存销售
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '工资
    Protected Overrides Function TransferWage() As Boolean
        ' The wage step sends no query text, like the other stub steps.
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '固定资产 - 资产类别
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '固定资产 - 卡片信息
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function

    '固定资产 - 计提记录
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        ' The last fixed-asset step also passes an empty SQL string, so its result comes only from
        ' TranData.
        Dim strSQL As String = ""
        Return CurrentTransfer.TranData(strSQL)
    End Function
End Class
