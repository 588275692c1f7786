Imports LibKD
Imports Std

''' <summary>The account set of the shipped .xls exports, collected once for the tests that read its steps.</summary>
Public Class JdyCollected
    ''' <summary>
    ''' The one account set that Accounts returns for the seven exports of the fixture; the tests
    ''' read its BegPeriod and EndPeriod directly.
    ''' </summary>
    Public ReadOnly Item As FinRowItem
    ''' <summary>
    ''' Collected once from Item and read by every test that takes the fixture, so a test that
    ''' changed one of its tables would change what later tests see.
    ''' </summary>
    Public ReadOnly Result As DataSet

    Public Sub New()
        Dim Collector As New JDY_Excel
        ' Accounts runs Init, points the database at the seven ";"-joined paths and lists the
        ' account sets. Single fails the fixture unless the exports give exactly one, and Collect
        ' then runs every step on it once.
        Item = Accounts(Collector, JDY_ExcelTests.Selection("科目列表_2007会计准则", "科目余额表_演示公司_2020年第3期", "外币科目余额表_演示公司_2020年第3期", "数量金额总账_演示公司_2020年第3期", "凭证导入模板_演示公司", "凭证列表_演示公司", "固定资产_202003")).Single()
        Result = Collector.Collect(Item)
    End Sub
End Class

''' <summary>
''' xUnit builds one JdyCollected before the first test of this class and hands that same instance
''' to each test's constructor; tests that need another selection build their own JDY_Excel.
''' </summary>
Public Class JDY_ExcelTests
    Implements IClassFixture(Of JdyCollected)

    Private ReadOnly Collected As JdyCollected

    Public Sub New(ByVal Collected As JdyCollected)
        Me.Collected = Collected
    End Sub

    ''' <summary>The selection of shipped exports, by their names without folder and extension.</summary>
    Friend Shared Function Selection(ParamArray ByVal Names() As String) As String
        ' A name with "/" is taken under DataDir as it stands, and any other name goes under jdy/.
        ' So "凭证列表_演示公司" becomes DataDir/jdy/凭证列表_演示公司.xls, and "jdy-two/科目列表_2013小企业" becomes
        ' DataDir/jdy-two/科目列表_2013小企业.xls. The ";"-joined paths are what Accounts sets as the
        ' database.
        Return String.Join(";", Names.Select(Function(N) IO.Path.Combine(DataDir, If(N.Contains("/"), N, "jdy/" & N) & ".xls")))
    End Function

    <Fact>
    Public Sub Accounts_GiveOneItemACompanyAndYear_FromThePeriodInTheName()
        ' The same balance export given twice still yields a single item, as the join of one name
        ' and year shows.
        Dim Items As List(Of FinRowItem) = Accounts(New JDY_Excel, Selection("科目列表_2007会计准则", "科目余额表_演示公司_2020年第3期", "科目余额表_演示公司_2020年第3期"))
        Assert.Equal("演示公司 2020", String.Join(";", Items.Select(Function(I) I.Name & " " & I.Year)))
        ' Period 3 comes from 第3期 in the balance export's name; the end period is 12 for this
        ' item.
        Assert.Equal("3-12", Collected.Item.BegPeriod & "-" & Collected.Item.EndPeriod)
    End Sub

    <Fact>
    Public Sub Collect_TwoCompanies_EachTakesItsOwnBalancesAndPeriods()
        Dim Collector As New JDY_Excel
        ' Two balance exports of different companies share one account list; each becomes its own
        ' item, in selection order.
        Dim Items As List(Of FinRowItem) = Accounts(Collector, Selection("科目列表_2007会计准则", "科目余额表_演示公司_2020年第3期", "jdy-two/科目余额表_乙公司_2021年第5期"))
        Dim First As DataTable = Collector.Collect(Items(0)).Tables("Balance")
        Dim Second As DataTable = Collector.Collect(Items(1)).Tables("Balance")
        Assert.Equal("演示公司 3-12,乙公司 5-12", String.Join(",", Items.Select(Function(I) I.Name & " " & I.BegPeriod & "-" & I.EndPeriod)))
        ' Each item's Collect reads only its own balance export: the first keeps the nine rows of
        ' the fixture, and the second has two rows with their own opening balances.
        Assert.Equal("1001,1002,1122,1122,1403,1405,2202,4001,6001", Values(First, "AcctCode"))
        Assert.Equal("1001,1122", Values(Second, "AcctCode"))
        Assert.Equal("50,700", Values(Second, "BegBal"))
    End Sub

    <Fact>
    Public Sub Collect_AccountListAfterTheBalances_GivesItsSystemAndTheForeignAmountsOfItems()
        Dim Collector As New JDY_Excel
        ' The account list comes last in the selection, after both 乙公司 exports, and it still sets
        ' the system of the single item.
        Dim Item As FinRowItem = Accounts(Collector, Selection("jdy-two/科目余额表_乙公司_2021年第5期", "jdy-two/外币科目余额表_乙公司_2021年第5期", "jdy-two/科目列表_2013小企业")).Single()
        Dim Result As DataSet = Collector.Collect(Item)
        ' 3001 is of category 3 under 2013小企业 (6 under 2007会计准则).
        Assert.Equal("1,1,3", Values(Result.Tables("Account"), "AcctCate"))
        ' Rows(1) is the 1122 row, the second of this export's two balance rows; its foreign
        ' columns come from the foreign-currency balance export.
        Dim Receivable As DataRow = Result.Tables("Balance").Rows(1)
        Assert.Equal("C09,USD,100,40", String.Join(",", Receivable("ProjCode1"), Receivable("FX_CurNO"), Receivable("FX_BAmount_s"), Receivable("FX_LJ_JF_WB")))
    End Sub

    <Fact>
    Public Sub Accounts_ThrowItsOwnMessages()
        ' With no balance export among the files, Accounts itself throws. Assert.Throws wants the
        ' exact type, so this is a plain Exception, not a subtype.
        Dim NoBalance As Exception = Assert.Throws(Of Exception)(Sub() Accounts(New JDY_Excel, Selection("科目列表_2007会计准则", "凭证列表_演示公司")))
        Assert.Contains("未发现余额表", NoBalance.Message)
        ' An account list whose name carries a system the collector doesn't know is refused at
        ' Accounts, before any Collect.
        Dim UnknownSystem As Exception = Assert.Throws(Of Exception)(Sub() Accounts(New JDY_Excel, Selection("科目列表_未知制度", "科目余额表_演示公司_2020年第3期")))
        Assert.Contains("会计制度", UnknownSystem.Message)
    End Sub

    <Fact>
    Public Sub Collect_WithoutAccountList_ThrowsItsOwnMessage()
        Dim Collector As New JDY_Excel
        ' Without an account list, Accounts still returns the item; only Collect fails.
        Dim Item As FinRowItem = Accounts(Collector, Selection("科目余额表_演示公司_2020年第3期")).Single()
        Assert.Contains("科目表", Assert.Throws(Of Exception)(Sub() Collector.Collect(Item)).Message)
    End Sub

    <Fact>
    Public Sub Collect_Account_TakesTheCategoryOfItsSystemAndTheAuxiliaryTypes()
        Dim Account As DataTable = Collected.Result.Tables("Account")
        ' There is one row per account code, although 1122 has two balance rows.
        Assert.Equal("1001,1002,1122,1403,1405,2202,4001,6001", Values(Account, "AcctCode"))
        Assert.Equal("1,1,1,1,1,2,3,5", Values(Account, "AcctCate"))
        ' The direction is 1 for the 1xxx codes and -1 for 2202, 4001 and 6001.
        Assert.Equal("1,1,1,1,1,-1,-1,-1", Values(Account, "AcctDC"))
        Assert.Equal(",,客户,,,供应商,,", Values(Account, "AcctProjTypeCode1"))
        Assert.Equal(",,部门,,,,,", Values(Account, "AcctProjTypeCode2"))
        Assert.Equal(",,,千克,件,,,", Values(Account, "FX_SLHSUnit"))
        ' Only 1002, the account with a USD balance in row 1 of Balance, has 1 here.
        Assert.Equal("0,1,0,0,0,0,0,0", Values(Account, "FX_SFQMTH"))
    End Sub

    <Fact>
    Public Sub Collect_Balance_SignsByDirectionAndAddsForeignAndQuantityAmounts()
        Dim Balance As DataTable = Collected.Result.Tables("Balance")
        ' There is one row per code and auxiliary combination: 1122 appears once for C01 and once
        ' for C02, both under D01.
        Assert.Equal("1001,1002,1122,1122,1403,1405,2202,4001,6001", Values(Balance, "AcctCode"))
        Assert.Equal(",,C01,C02,,,V01,,", Values(Balance, "ProjCode1"))
        Assert.Equal(",,D01,D01,,,,,", Values(Balance, "ProjCode2"))
        ' 1122 for C02 opens at -200 and 4001 at -300, while 2202 keeps 800 and 6001 opens at 0.
        Assert.Equal("1000,7000,500,-200,1000,2000,800,-300,0", Values(Balance, "BegBal"))
        Assert.Equal("600,2100,0,0,0,0,0,0,0", Values(Balance, "FX_LJ_JF"))
        Dim Bank As DataRow = Balance.Rows(1)
        ' Row 1 is 1002: it opens at 1000 USD, with 300 USD on the debit side and 30 on the credit
        ' side.
        Assert.Equal("USD,1000,300,30", String.Join(",", Bank("FX_CurNO"), Bank("FX_BAmount_s"), Bank("FX_LJ_JF_WB"), Bank("FX_LJ_DF_WB")))
        ' Row 5 is 1405, the account with unit 件: 45 in and 10 out by quantity.
        Assert.Equal("45,10", Balance.Rows(5)("FX_LJ_JF_SL") & "," & Balance.Rows(5)("FX_LJ_DF_SL"))
    End Sub

    <Fact>
    Public Sub Collect_OpeningQuantity_TakesTheDirectionOfItsBalance()
        Dim Balance As DataTable = Collected.Result.Tables("Balance")
        ' 1403 opens 贷 10 and 1405 借 10, both on 借 accounts.
        Assert.Equal("-10,10", Balance.Rows(4)("BegQty") & "," & Balance.Rows(5)("BegQty"))
    End Sub

    <Fact>
    Public Sub Collect_ProjectsAreTheAuxiliaryItemsOfBalancesAndVouchers()
        ' The project types come in the order 客户, 部门, 供应商, and ProjTypeCode holds the type's name
        ' rather than a number.
        Assert.Equal("客户,部门,供应商", Values(Collected.Result.Tables("ProjectType"), "ProjTypeName"))
        Dim Project As DataTable = Collected.Result.Tables("Project")
        Assert.Equal("客户,客户,部门,供应商", Values(Project, "ProjTypeCode"))
        Assert.Equal("C01,C02,D01,V01", Values(Project, "ProjCode"))
        Assert.Equal("客户甲,客户乙,财务部,供应商甲", Values(Project, "ProjName"))
    End Sub

    <Fact>
    Public Sub Collect_Voucher_TakesItsMakerFromTheVoucherList()
        ' The last line of 凭证列表, 2221 in 记-2, matches no voucher line and changes none.
        Dim Voucher As DataTable = Collected.Result.Tables("Voucher")
        ' There are four voucher lines in order, and MakeUser is filled in from 凭证列表 by matching
        ' lines.
        Assert.Equal("1122,6001,1405,2202", Values(Voucher, "AcctCode"))
        Assert.Equal("王会计,王会计,赵会计,赵会计", Values(Voucher, "MakeUser"))
        ' The period comes as two-digit text, "03".
        Assert.Equal("03,03,03,03", Values(Voucher, "IntPeriod"))
        Assert.Equal("C01,,,V01", Values(Voucher, "ProjCode1"))
        Assert.Equal("D01,,,", Values(Voucher, "ProjCode2"))
        ' Only the 1405 line carries a quantity, 5 in 件, the same unit that account 1405 has in
        ' Account.
        Assert.Equal("0,0,5,0", Values(Voucher, "DebitQty"))
        Assert.Equal(",,件,", Values(Voucher, "FX_UnitID"))
    End Sub

    <Fact>
    Public Sub Collect_Period_GivesTheTwelveMonths()
        Dim Period As DataTable = Collected.Result.Tables("Period")
        ' Twelve monthly periods of the item's year 2020, from 2020-01-01 to 2020-12-31.
        Assert.Equal(12, Period.Rows.Count)
        Assert.Equal("2020-01-01|2020-12-31", Period.Rows(0)("StartPeriod") & "|" & Period.Rows(11)("EndPeriod"))
    End Sub

    <Fact>
    Public Sub Collect_FixedAssets_ReadTheSheetOfTheCompanyAndYear()
        Dim Card As DataTable = Collected.Result.Tables("FA_Card")
        ' The 固定资产_202003 sheet gives two cards; decimals such as 0.05 and 1666.67 come back as
        ' the text CStr gives for them.
        Assert.Equal("FA001,FA002", Values(Card, "FACode"))
        Assert.Equal("办公楼,电脑", Values(Card, "FAName"))
        Assert.Equal("2018-01-01,2019-06-01", Values(Card, "FADate"))
        Assert.Equal("200000,6000", Values(Card, "FAOrgValue"))
        Assert.Equal("平均年限法,平均年限法", Values(Card, "FADeprMethod"))
        Assert.Equal("0.05,0", Values(Card, "FARate"))
        Assert.Equal("19800,1666.67", Values(Card, "FASumDepr"))
        Assert.Equal("6602,6602", Values(Card, "FX_AssetCheckAcct"))
        Assert.Equal("1602,1602", Values(Card, "FX_DeprSumCheckAcctv"))
        Dim Depreciation As DataTable = Collected.Result.Tables("FA_Depreciation")
        Assert.Equal("3,3", Values(Depreciation, "FAPeriod"))
        Assert.Equal("800,166.67", Values(Depreciation, "FACurDepr"))
    End Sub

    <Fact>
    Public Sub Collect_FixedAssetSheetWithoutCodeColumn_ThrowsItsOwnMessage()
        Dim Collector As New JDY_Excel
        ' The bad sheet lacks the 资产编码 column; Accounts still finds the item, and Collect throws
        ' with a message naming that column.
        Dim Item As FinRowItem = Accounts(Collector, Selection("科目列表_2007会计准则", "科目余额表_演示公司_2020年第3期", "jdy-bad/固定资产_202003")).Single()
        Assert.Contains("资产编码", Assert.Throws(Of Exception)(Sub() Collector.Collect(Item)).Message)
    End Sub
End Class
