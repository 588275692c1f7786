Imports LibKD
Imports Std

''' <summary>
''' Each test builds its own SQLite data file from kingdee.sql in a new temp folder, so no test sees
''' another's changes and no fixture is shared.
''' </summary>
Public Class K3StdTests
    ''' <summary>Collects the one account set of a data file made from the shipped script and Changes.</summary>
    Private Shared Function Collect(ByVal Collector As K3Std, Optional ByVal Changes As String = "", Optional ByVal Shape As Boolean? = Nothing) As DataSet
        ' Changes are appended to the script, so they run after the tables are filled: an UPDATE
        ' edits the demo rows and a DROP removes a table. Single requires the file to hold exactly
        ' one account set.
        Dim Item As FinRowItem = Accounts(Collector, MakeDataFile(IO.Path.Combine(NewFolder(), "demo.AIS"), Changes)).Single()
        ' Shape overwrites the SupportMutiProject flag that Accounts derived from the file;
        ' Nothing keeps the derived flag.
        If Shape.HasValue Then Item.ExpPara("SupportMutiProject") = Shape.Value
        Return Collector.Collect(Item)
    End Function

    <Fact>
    Public Sub Accounts_ListsTheKamAccountSetsNotDeleted()
        Dim Folder As String = NewFolder()
        ' Dropping GLAcct's FCustomer column is what makes Accounts set SupportMutiProject to
        ' False, as the last assert shows.
        Dim DataFile As String = MakeDataFile(IO.Path.Combine(Folder, "demo.AIS"), "ALTER TABLE GLAcct DROP COLUMN FCustomer;")
        ' The KAM is built from the same script, and only its row 001 is pointed at DataFile;
        ' Single shows that one account set comes through.
        Dim Item As FinRowItem = Accounts(New K3Std, MakeKam(Folder, DataFile)).Single()
        ' ItemConn.DataBase is the data file from FFullPath, not the KAM path.
        Assert.Equal("001|演示账套|" & DataFile, Item.Code & "|" & Item.Name & "|" & Item.ItemConn.DataBase)
        ' The books are in use from period 4 of 2020 and are current at period 6 of 2020.
        Assert.Equal("2020,4,2020,6", String.Join(",", Item.AcctInfo_UseYear, Item.AcctInfo_UseMonth, Item.AcctInfo_CurrentYear, Item.AcctInfo_CurrentMonth))
        Assert.False(CBool(Item.ExpPara("SupportMutiProject")))
    End Sub

    <Fact>
    Public Sub Accounts_GivesAnItemADataFileOfTheList()
        Dim Folder As String = NewFolder()
        Dim Ais As String = MakeDataFile(IO.Path.Combine(Folder, "demo.AIS"))
        Dim Aiy As String = MakeDataFile(IO.Path.Combine(Folder, "demo.AIY"), "ALTER TABLE GLAcct DROP COLUMN FCustomer;")
        ' This is a ";"-list of data files: the empty entry and the trailing ";" are skipped,
        ' giving two items in the given order.
        Dim Items As List(Of FinRowItem) = Accounts(New K3Std, Ais & ";;" & Aiy & ";")
        Assert.Equal(Ais & ";" & Aiy, String.Join(";", Items.Select(Function(I) I.ItemConn.DataBase)))
        ' YearEnd is 0 for the .AIS file and 1 for the .AIY file.
        Assert.Equal("0,1", String.Join(",", Items.Select(Function(I) I.YearEnd)))
        ' The flag is set per file: the .AIS keeps FCustomer and gets True, while the .AIY lost it
        ' and gets False.
        Assert.Equal("True,False", String.Join(",", Items.Select(Function(I) I.ExpPara("SupportMutiProject"))))
    End Sub

    <Fact>
    Public Sub Collect_TransfersEveryStep()
        Dim Collector As New K3Std
        Dim Result As DataSet = Collect(Collector)
        ' With all source tables present, no step is skipped.
        Assert.Empty(Collector.SkippedSteps)
        Dim Define As DataRow = Result.Tables("Define").Rows(0)
        ' BegPeriod 4 is where the books start, and EndPeriod is 12.
        Assert.Equal("演示公司,2020,4,12", String.Join(",", Define("CompanyName"), Define("Year"), Define("BegPeriod"), Define("EndPeriod")))
        Assert.Equal("1,2,3,4,5,6,7,8,9,10,11,12", Values(Result.Tables("Period"), "IntPeriod"))
        ' Only the second project has a parent, C01; the single-project shape fills no parent.
        Assert.Equal(",C01,,,,", Values(Result.Tables("Project"), "ProjParentCode"))
        Assert.Equal("客户,部门,职员,供应商", Values(Result.Tables("ProjectType"), "ProjTypeName"))

        Dim Account As DataTable = Result.Tables("Account")
        ' There are six accounts; AcctProjCount is 2 only for the third, which has type code 2 in
        ' its second slot.
        Assert.Equal("1,1,1,1,2,6", Values(Account, "AcctCate"))
        Assert.Equal("1,1,1,1,-1,-1", Values(Account, "AcctDC"))
        Assert.Equal("1,1,2,1,1,1", Values(Account, "AcctProjCount"))
        ' Type codes here are numbers, not names as in the JDY collector.
        Assert.Equal(",,2,,,", Values(Account, "AcctProjTypeCode2"))
        Assert.Equal(",,,,5,", Values(Account, "AcctProjTypeCode4"))
        ' The second account, 1002, keeps its books in USD and the others in RMB.
        Assert.Equal("RMB,USD,RMB,RMB,RMB,RMB", Values(Account, "FX_WBBZ"))

        ' The books start at period 4 of the collected year: the year-to-date figures come from period 1.
        Dim Balance As DataTable = Result.Tables("Balance")
        Assert.Equal("1001,1002,1122,1122,1405,2202", Values(Balance, "AcctCode"))
        ' 1122 splits into two rows, each item in the slot of its type: D01 lands in slot 2 and
        ' C01 in slot 1, and 2202's V01 lands in slot 4.
        Assert.Equal(",,,C01,,", Values(Balance, "ProjCode1"))
        Assert.Equal(",,D01,,,", Values(Balance, "ProjCode2"))
        Assert.Equal(",,,,,V01", Values(Balance, "ProjCode4"))
        Assert.Equal("1000,100,500,500,2000,-800", Values(Balance, "FX_BAmount_s"))
        ' FX_BAmount_s and BegBal differ only for 1002: 100 in USD against 700 in the base
        ' currency.
        Assert.Equal("1000,700,500,500,2000,-800", Values(Balance, "BegBal"))
        ' 1002 is USD: 70 in the base currency (FBase true), 10 in USD.
        Assert.Equal("100,70,,,,", Values(Balance, "FX_LJ_JF"))
        Assert.Equal("100,10,,,,", Values(Balance, "FX_LJ_JF_WB"))
        ' Only 1405 carries a debit quantity, 2.
        Assert.Equal(",,,,2,", Values(Balance, "FX_LJ_JF_SL"))
        ' BalanceFull has its own rows: two for 1001 and one for 2202.
        Assert.Equal("1001,1001,2202", Values(Result.Tables("BalanceFull"), "Code"))

        Dim Voucher As DataTable = Result.Tables("Voucher")
        ' There are two vouchers of two lines each; the first has state 1 and the second 0.
        Assert.Equal("1,1,2,2", Values(Voucher, "GroupNum"))
        Assert.Equal("1,1,0,0", Values(Voucher, "FX_VchState"))
        Assert.Equal("0,0,5,0", Values(Voucher, "DebitQty"))
        Assert.Equal(",,,V01", Values(Voucher, "ProjCode4"))

        Assert.Equal("1405", Values(Result.Tables("ICCate"), "ICCode"))
        ' No ICType table is added at all; the DataTableCollection indexer gives Nothing for a
        ' name it doesn't hold, so this checks absence rather than emptiness.
        Assert.Null(Result.Tables("ICType"))
        Assert.Equal("3,1,2", Values(Result.Tables("ICItem"), "PriceFlag"))
        Assert.Equal("1", Values(Result.Tables("ICStock"), "ICStockCode"))
        ' There are three business types, and only 销售出库 is flagged 1.
        Assert.Equal("销售出库,外购入库单,外购退货", Values(Result.Tables("ICBussType"), "ICBussName"))
        Assert.Equal("1,0,0", Values(Result.Tables("ICBussType"), "ICBussTypeFlag"))
        Assert.Equal("20", Values(Result.Tables("ICBal"), "ICBegQty"))
        Assert.Equal("40000001,40000002,40000003", Values(Result.Tables("ICList"), "ICListID"))
        ' The third list row has quantity -1; the IDs start at 40000001.
        Assert.Equal("5,2,-1", Values(Result.Tables("ICList"), "ICQty"))
        Assert.Equal(",客户甲,", Values(Result.Tables("ICList"), "ICCustomName"))
        Assert.Equal("采购,退货", Values(Result.Tables("IC_Buy"), "ICBuyCate"))
        ' The 退货 row has a negative amount, -58.5 against 585, at the same rate of 0.17.
        Assert.Equal("585,-58.5", Values(Result.Tables("IC_Buy"), "ICAmount"))
        Assert.Equal("0.17,0.17", Values(Result.Tables("IC_Buy"), "ICTaxRate"))
        ' 客户甲 reaches both ICList's second row and the sale.
        Assert.Equal("客户甲", Values(Result.Tables("IC_Sale"), "ICCustomer"))
        Assert.Equal("基本工资,奖金", Values(Result.Tables("Wage"), "ItemName"))
        Assert.Equal("5000,800", Values(Result.Tables("Wage"), "ItemValue"))
        Assert.Equal("房屋,设备", Values(Result.Tables("FA_Cate"), "FAName"))

        Dim Card As DataTable = Result.Tables("FA_Card")
        ' The second card has no depreciation method and a rate of 0.
        Assert.Equal("平均年限法,", Values(Card, "FADeprMethod"))
        Assert.Equal("0.05,0", Values(Card, "FARate"))
        ' These two columns exist only in the multi-project shape, as the next test shows.
        Assert.Equal("0,100", Values(Card, "FX_AssetDecPreValueT"))
        Assert.Equal("1603,1603", Values(Card, "FX_AMiuValueRead"))
        Assert.Equal("0.005,0", Values(Result.Tables("FA_Depreciation"), "FACurRate"))
    End Sub

    <Fact>
    Public Sub Collect_WithoutFCustomer_TakesTheSingleProjectShapes()
        ' FCustomer stays in the file here; forcing the flag to False alone selects the
        ' single-project shape.
        Dim Result As DataSet = Collect(New K3Std, Shape:=False)
        Assert.Equal(",,,,,", Values(Result.Tables("Project"), "ProjParentCode"))
        ' In this shape every auxiliary item goes into ProjCode1 (both 1122 rows with C01 and D01,
        ' and 2202's V01), and no slot column past 1 is created.
        Assert.Equal(",,C01,D01,,V01", Values(Result.Tables("Balance"), "ProjCode1"))
        Assert.False(Result.Tables("Balance").Columns.Contains("ProjCode2"))
        Assert.False(Result.Tables("FA_Card").Columns.Contains("FX_AssetDecPreValueT"))
        Assert.False(Result.Tables("FA_Card").Columns.Contains("FX_AMiuValueRead"))
    End Sub

    <Fact>
    Public Sub Collect_BooksStartedAtPeriod1_GiveNoYearToDate()
        ' With FStartPeriod 1, only 1001 and 1002 get rows, opening at 800 and 630 instead of 1000
        ' and 700.
        Dim Balance As DataTable = Collect(New K3Std, "UPDATE GLPref SET FStartPeriod=1;").Tables("Balance")
        Assert.Equal("1001,1002", Values(Balance, "AcctCode"))
        Assert.Equal("800,630", Values(Balance, "BegBal"))
        Assert.Equal("0,0", Values(Balance, "FX_LJ_JF"))
        ' The column set follows the shape, not the rows: slot 4 exists although no remaining row
        ' uses it.
        Assert.True(Balance.Columns.Contains("ProjCode4"))
    End Sub

    <Fact>
    Public Sub Collect_PeriodsFollowFPeriodByMonth()
        ' -1: the natural months.
        Dim Period As DataTable = Collect(New K3Std, "UPDATE GLPref SET FPeriodByMonth=-1;").Tables("Period")
        ' The second month of 2020 ends on the 29th, since 2020 is a leap year.
        Assert.Equal("2020-02-01|2020-02-29", Period.Rows(1)("StartPeriod") & "|" & Period.Rows(1)("EndPeriod"))
        ' Another value: periods of FDaysPerPeriod days, 25 when 0, and FPeriodsPerYear of them.
        Dim Result As DataSet = Collect(New K3Std, "UPDATE GLPref SET FPeriodByMonth=0, FPeriodsPerYear=10;")
        Period = Result.Tables("Period")
        ' Period 1 runs from the 26th of December of the year before to the 25th of January.
        Assert.Equal("2019-12-26|2020-01-25", Period.Rows(0)("StartPeriod") & "|" & Period.Rows(0)("EndPeriod"))
        ' Define's EndPeriod follows FPeriodsPerYear.
        Assert.Equal("10", Result.Tables("Define").Rows(0)("EndPeriod"))
        ' A period that would end past its month ends on the month's last day.
        Period = Collect(New K3Std, "UPDATE GLPref SET FPeriodByMonth=0, FDaysPerPeriod=31;").Tables("Period")
        ' February has no 31st, so period 2 ends on 2020-02-29 and period 3 starts the day after,
        ' on 2020-03-01.
        Assert.Equal("2020-02-01|2020-02-29|2020-03-01", Period.Rows(1)("StartPeriod") & "|" & Period.Rows(1)("EndPeriod") & "|" & Period.Rows(2)("StartPeriod"))
    End Sub

    <Fact>
    Public Sub Collect_SkipsTheStepsWhoseTablesAreMissing()
        Dim Collector As New K3Std
        Dim Tables() As String = {"ICItem", "ICStock", "ICVch", "ICVchEntry", "ICBal", "ICBill", "ICBillEntry", "ICInvoice", "ICInvoiceEntry", "PAData", "PAItem", "GLEmp", "GLEmpGroup", "FAGroup", "FACard", "FABal"}
        ' Sixteen source tables are dropped, and the steps that need them are skipped without an
        ' exception.
        Dim Result As DataSet = Collect(Collector, String.Concat(Tables.Select(Function(T) "DROP TABLE " & T & ";")))
        ' SkippedSteps holds the output names of the twelve skipped steps, in this order.
        Assert.Equal("ICCate,ICItem,ICStock,ICBussType,ICBal,ICList,IC_Buy,IC_Sale,Wage,FA_Cate,FA_Card,FA_Depreciation", String.Join(",", Collector.SkippedSteps))
        ' Only the eight tables of the remaining steps are in the result.
        Assert.Equal("Define,Period,Project,ProjectType,Account,Balance,BalanceFull,Voucher", String.Join(",", Result.Tables.Cast(Of DataTable).Select(Function(T) T.TableName)))
    End Sub
End Class
