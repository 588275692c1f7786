' Reads account sets from an Access-based accounting store and feeds them to the shared collection
' pipeline inherited from LibFinCollect. Initial fixes the database type, the file filters and the
' per-module table checks. AutoGet or the caller then sets ConnectParamter.DataBase, and
' GetAccounts turns it into one FinRowItem per account set, each with its own connection, start
' and current year and period, and a SupportMutiProject flag. Most Transfer methods build one
' Access SQL string for CurrentRowItem, alias each column through AppendColName, and pass it to
' CurrentTransfer.TranData. Those queries and the GLPref lookups read CurrentRowItem and its
' ItemConn, so a row item must be current before any of them runs.
Imports Core
Imports Core.DataProvider
Imports Core.Enums
Imports Core.SQLOperator
Imports Core.Common

Imports Std

''' <summary>
''' Supplies the store-specific configuration, account-set discovery and extraction queries as
''' overrides of the LibFinCollect hooks, and keeps no instance state of its own beyond what the
''' base class holds.
''' </summary>
Public Class K3Std
    Inherits LibFinCollect

    ''' <summary>
    ''' Key in each FinRowItem.ExpPara. GetAccounts stores under it the result of CheckTable on
    ''' GLAcct and FCustomer, and TransferProject, TransferBalance and TransferFA_Card read it back
    ''' through Item, so the key text must stay identical in all four places.
    ''' </summary>
    Private Const SupportMutiProject As String = "SupportMutiProject"
    ''' <summary>
    ''' Runs once to fill CurrentMainConfig before any search or transfer. The connection values set
    ''' here are what every provider created later in GetAccounts is derived from.
    ''' </summary>
    Protected Overrides Sub Initial()

        Me.CurrentMainConfig.DataBaseType = DbCate.Access
        Me.CurrentMainConfig.ConnectParamter.User = "morningstar"
        Me.CurrentMainConfig.ConnectParamter.Password = "YOUR_PASSWORD"
        ' The server entry is a file path built from the driver folder given in
        ' CurrentInitParameter, not a network host, so it follows wherever that folder is
        ' configured.
        Me.CurrentMainConfig.ConnectParamter.Server = IO.Path.Combine(Me.CurrentInitParameter.DriverPathAccess, "system.mda")

        ' The first filter matches the data files by extension, with several wildcard patterns
        ' separated by semicolons. The second matches only the account-set manager file. Which one
        ' is selected decides the branch GetAccounts takes, because a chosen KAM path and a
        ' semicolon list of data files are handled differently.
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New Std.SearchFilter("数据文件(*.AIS)", "*.AIS;*.AIY;*.ARA;*.A0?;*.A1?;*.A2?;*.A3?;*.A8?;*.A9?", True))
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New Std.SearchFilter("帐套文件", "KdAisMng.KAM", False))

        ' Each checker pairs a number with a table name and is registered in the list for one
        ' module. The same number may appear with several tables, as 105 and 110 do here, and the
        ' same table may appear under several numbers.
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(104, "GLAcct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GLAcct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GLBal"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(105, "GLQtyBal"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GLAcct"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GLBal"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(110, "GLQtyBal"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "GLPeriod"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(101, "GLPref"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(108, "GLObj"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(109, "GLCls"))
        Me.CurrentMainConfig.CheckService.GLChecker.Add(New Checker(106, "GLVch"))


        ' Inventory checks cover the bill, invoice and voucher tables together with the shared GL
        ' tables (GLCy, GLObj, GLAcct) that the IC transfers join against.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(206, "ICBal"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(204, "ICVch"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "ICBill"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "ICBillEntry"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "ICItem"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "GLCy"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(209, "GLObj"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "ICItem"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(201, "GLAcct"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(203, "ICItem"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "GLObj"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ICVch"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(207, "ICVchEntry"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "ICInvoice"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "ICInvoiceEntry"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "ICItem"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "GLCy"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(210, "GLObj"))
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(205, "ICStock"))
        ' This entry carries an empty table name, so whatever consumes the checker list gets a
        ' number with no table attached.
        Me.CurrentMainConfig.CheckService.ICChecker.Add(New Checker(202, ""))

        ' Fixed-asset checks name FACard, FABal and FAGroup, the three tables read by
        ' TransferFA_Cate, TransferFA_Card and TransferFA_Depreciation.
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FACard"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(404, "FABal"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(401, "FAGroup"))
        Me.CurrentMainConfig.CheckService.FAChecker.Add(New Checker(406, "FABal"))


        ' Wage checks list every table joined in TransferWage: PAData, PAItem, GLEmp, GLEmpGroup
        ' and GLObj.
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "PAData"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "PAItem"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "GLEmp"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "GLEmpGroup"))
        Me.CurrentMainConfig.CheckService.WageChecker.Add(New Checker(301, "GLObj"))

    End Sub
    ''' <summary>
    ''' Resolves the data folder without user input. A parameter already present is kept. Otherwise
    ''' KdHelp supplies a path, and if that is empty too the method returns False and DataBase is
    ''' left untouched.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        If Me.CurrentSearchResult.Parameter = "" Then
            Me.CurrentSearchResult.Parameter = KdHelp.GetKingDeePath
        End If
        If Me.CurrentSearchResult.Parameter = "" Then
            Return False
        End If
        ' Pointing DataBase at the KAM manager file inside the folder makes GetAccounts take its
        ' first branch and list account sets from SysAisMngr.
        Me.CurrentMainConfig.ConnectParamter.DataBase = Me.CurrentSearchResult.Parameter & "\KdAisMng.KAM"
        Return True
    End Function

    ''' <summary>
    ''' Returns an empty list, so this source offers no install-based search candidates and relies
    ''' on AutoGet or a user-picked file.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Return New List(Of SearchParameter)
    End Function
    ''' <summary>
    ''' Builds one FinRowItem per account set. A DataBase ending in KAM is treated as the manager
    ''' file and its SysAisMngr rows are listed. Any other value is split on semicolons into
    ''' individual data files. Each item receives its own provider, its start and current year and
    ''' period from GLPref, and the SupportMutiProject flag.
    ''' </summary>
    Protected Overrides Function GetAccounts() As List(Of FinRowItem)
        Dim Res As New List(Of FinRowItem)
        If Me.CurrentMainConfig.ConnectParamter.DataBase.EndsWith("KAM") Then
            ' Anything from the first semicolon on is cut away and the shortened path is written
            ' back to DataBase, so the manager connection opens a single file. The EndsWith check
            ' above has already run on the full string.
            If Me.CurrentMainConfig.ConnectParamter.DataBase.IndexOf(";") > -1 Then
                Me.CurrentMainConfig.ConnectParamter.DataBase = Me.CurrentMainConfig.ConnectParamter.DataBase.Substring(0, Me.CurrentMainConfig.ConnectParamter.DataBase.IndexOf(";"))
            End If
            ' Only undeleted sets are returned, ordered by name and then year, so several years of
            ' the same set come out next to each other. Column 4 used below is FFullPath, counting
            ' FAisName twice as the select list does.
            Dim StrSQL As String = "SELECT FAisNo"
            StrSQL &= vbCrLf & ",FAisName "
            StrSQL &= vbCrLf & ",FAisYear,FAisName,FFullPath "
            StrSQL &= vbCrLf & " From SysAisMngr "
            StrSQL &= vbCrLf & " Where fDeleted = 0 "
            StrSQL &= vbCrLf & " Order By FAisName,fAisYear "
            Me.CurrentMainConfig.MainConn.CommandText = StrSQL
            Dim Rst As DataTable = Me.CurrentMainConfig.MainConn.GetDataTable
            Dim Cnt As Integer
            ' An empty or missing table gives a count of zero, so the loop does not run and an
            ' empty list is returned instead of reading rows.
            If CheckEmpty(Rst) Then
                Cnt = 0
            Else
                Cnt = Rst.Rows.Count
            End If
            For I As Integer = 0 To Cnt - 1
                ' Each account set gets a provider derived from the main connection with only the
                ' database swapped for that set's full path, so the set's tables are queried on
                ' its own connection and not on the manager file.
                Dim Conn As DataProvider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, FormatValue(Rst.Rows(I)(4)))
                Dim CurrentItem As FinRowItem = New FinRowItem
                CurrentItem.Code = FormatValue(Rst.Rows(I)(0))
                CurrentItem.Name = FormatValue(Rst.Rows(I)(1))
                CurrentItem.ItemConn = Conn
                ' Fills the four ByRef year and period fields directly on the new item. They stay
                ' 0 when GLPref has no row.
                Me.OnGetKingDeeOption(Conn, CurrentItem.AcctInfo_UseYear, CurrentItem.AcctInfo_UseMonth, CurrentItem.AcctInfo_CurrentYear, CurrentItem.AcctInfo_CurrentMonth)
                ' Recorded per item because sets in one manager file may differ; later transfers
                ' read this flag to pick between query shapes.
                CurrentItem.ExpPara.Add(SupportMutiProject, CheckTable(Conn, "GLAcct", "FCustomer"))
                Res.Add(CurrentItem)
            Next
        Else
            ' Empty segments are skipped, so "a.AIS;;b.AIY;" yields two items. Items built here
            ' keep an empty Code and Name, since the data files alone carry neither.
            Dim AllData As String() = Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
            For I As Integer = 0 To AllData.Length - 1
                If AllData(I) = "" Then
                Else
                    Dim Conn As DataProvider = ConnectService.Instance.CreateProviderFrom(Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.Database, AllData(I))
                    Dim CurrentItem As FinRowItem = New FinRowItem
                    CurrentItem.Code = ""
                    CurrentItem.Name = ""
                    CurrentItem.ItemConn = Conn
                    ' YearEnd is 1 only for paths ending in AIY, so for "x.AIY" it is 1 and for
                    ' "x.AIS" or "x.A05" it is 0.
                    CurrentItem.YearEnd = IIf(AllData(I).EndsWith("AIY"), 1, 0)
                    Me.OnGetKingDeeOption(Conn, CurrentItem.AcctInfo_UseYear, CurrentItem.AcctInfo_UseMonth, CurrentItem.AcctInfo_CurrentYear, CurrentItem.AcctInfo_CurrentMonth)
                    CurrentItem.ExpPara.Add(SupportMutiProject, CheckTable(Conn, "GLAcct", "FCustomer"))
                    Res.Add(CurrentItem)
                End If
            Next
        End If
        Return Res
    End Function

    ''' <summary>
    ''' Reads the start year and period and the current year and period from the first GLPref row of
    ''' the given connection. The results go out through ByRef parameters, so one query fills all
    ''' four fields of the caller's item.
    ''' </summary>
    Private Sub OnGetKingDeeOption(ByVal db As DataProvider, ByRef FStartYear As Integer, ByRef FStartPeriod As Integer, ByRef FCurrYear As Integer, ByRef FCurrPeriod As Integer)
        ' All outputs are zeroed first so an empty GLPref, caught by the early return below,
        ' leaves 0 and not whatever the caller held.
        FStartYear = 0
        FStartPeriod = 0
        FCurrYear = 0
        FCurrPeriod = 0
        db.CommandText = "Select * from GLPref"
        Dim Rst As DataTable = db.GetDataTable
        If CheckEmpty(Rst) Then Return
        ' Only row 0 is read. Values are converted with the Int format, so the fields are integers
        ' whatever the stored type is.
        FStartYear = FormatValue(Rst.Rows(0)("FStartYear"), iDataFormat.Int)
        FStartPeriod = FormatValue(Rst.Rows(0)("FStartPeriod"), iDataFormat.Int)
        FCurrYear = FormatValue(Rst.Rows(0)("FCurrYear"), iDataFormat.Int)
        FCurrPeriod = FormatValue(Rst.Rows(0)("FCurrPeriod"), iDataFormat.Int)
    End Sub


    ''' <summary>
    ''' Looks up one GLPref column on the current row item's connection and returns what GetValue
    ''' yields. The key is concatenated into the SQL as written, so callers pass literal column
    ''' names only.
    ''' </summary>
    Private Function OnGetKingDeeOption(ByVal sKey As String) As Object
        Me.CurrentRowItem.ItemConn.CommandText = "Select " & sKey & " from GLPref"
        Return Me.CurrentRowItem.ItemConn.GetValue
    End Function

    ''' <summary>
    ''' Counts the current year's real periods: period numbers above 0 whose start and end dates are
    ''' both filled. GetPeriods uses it when periods come from the GLPeriod table.
    ''' </summary>
    Private Function OnGetPeriodCount() As Integer
        Dim StrSQL As String = "Select count(*) From GLPeriod "
        StrSQL &= vbCrLf & " Where fYear=" & Me.CurrentRowItem.Year
        StrSQL &= vbCrLf & " and fPeriod>0"
        StrSQL &= vbCrLf & " and not fStartDate is null"
        StrSQL &= vbCrLf & " and not fEndDate is null "
        Me.CurrentRowItem.ItemConn.CommandText = StrSQL
        Return FormatValue(Me.CurrentRowItem.ItemConn.GetValue, iDataFormat.Int)
    End Function

    ''' <summary>
    ''' Company name is the GLPref FCompany value, formatted to a string.
    ''' </summary>
    Protected Overrides Function GetCompanyName() As String
        Return FormatValue(Me.OnGetKingDeeOption("FCompany"))
    End Function
    ''' <summary>
    ''' Offers exactly one year, the current year stored in GLPref, whatever years the set holds.
    ''' </summary>
    Protected Overrides Function GetYears() As List(Of Integer)
        Dim Res As List(Of Integer) = New List(Of Integer)
        Res.Add(FormatValue(Me.OnGetKingDeeOption("FCurrYear"), iDataFormat.Int))
        Return Res
    End Function
    ''' <summary>
    ''' Returns the period numbers to export for CurrentRowItem.Year, from the first usable period
    ''' to the last period of the year.
    ''' </summary>
    Protected Overrides Function GetPeriods() As List(Of Integer)
        Dim FStartPeriod As Integer = 1
        Dim ByMonth As Integer = FormatValue(Me.OnGetKingDeeOption("FPeriodByMonth"), iDataFormat.Int)
        Dim inPeriodCount As Integer
        ' In the set's start year the list begins at the GLPref start period, and in any other
        ' year it begins at 1.
        If Me.CurrentRowItem.Year = FormatValue(Me.OnGetKingDeeOption("FStartYear"), iDataFormat.Int) Then
            FStartPeriod = FormatValue(Me.OnGetKingDeeOption("FStartPeriod"), iDataFormat.Int)
        End If
        ' FPeriodByMonth picks the count: 1 counts GLPeriod rows, -1 uses twelve, and any other
        ' value uses FPeriodsPerYear. TransferPeriod branches on the same values.
        If ByMonth = 1 Then
            inPeriodCount = Me.OnGetPeriodCount
        ElseIf ByMonth = -1 Then
            inPeriodCount = 12
        Else
            inPeriodCount = FormatValue(Me.OnGetKingDeeOption("FPeriodsPerYear"), iDataFormat.Int)
        End If
        ' A zero or negative count falls back to twelve, so an empty GLPeriod or missing setting
        ' still yields a usable list.
        If inPeriodCount <= 0 Then inPeriodCount = 12
        Dim Res As New List(Of Integer)
        ' The list runs from FStartPeriod to inPeriodCount inclusive. With 12 periods and start
        ' period 4 the loop runs I = 0 to 8 and returns 4 through 12. A start above the count
        ' gives an empty list.
        For I As Integer = 0 To inPeriodCount - FStartPeriod
            Res.Add(FStartPeriod + I)
        Next
        Return Res
    End Function

    ''' <summary>
    ''' The query text comes from the base class GetDefineData; this override only forwards it to
    ''' the transfer.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        Return Me.CurrentTransfer.TranData(Me.GetDefineData)
    End Function

    ''' <summary>
    ''' Exports period boundaries using the same FPeriodByMonth choice as GetPeriods, so the list of
    ''' periods and their dates come from the same source.
    ''' </summary>
    Protected Overrides Function TransferPeriod() As Boolean
        Dim StrSQL As String = ""
        ' A missing or unreadable setting formats to 0 and so falls to the Case Else branch.
        Select Case FormatValue(Me.OnGetKingDeeOption("FPeriodByMonth"), iDataFormat.Int, 0)
            Case 1
                StrSQL = "Select fPeriod" & Me.AppendColName("IntPeriod")
                StrSQL &= vbCrLf & ",fStartDate" & Me.AppendColName("StartPeriod")
                StrSQL &= vbCrLf & ",fEndDate" & Me.AppendColName("EndPeriod")
                StrSQL &= vbCrLf & " From GLPeriod "
                StrSQL &= vbCrLf & " Where (fYear=" & Me.CurrentRowItem.Year & ")"
                StrSQL &= vbCrLf & " and (fPeriod>0) "
                StrSQL &= vbCrLf & " and (not fStartDate is null)"
                StrSQL &= vbCrLf & " and (not fEndDate is null) "
                StrSQL &= vbCrLf & " Order by fPeriod"
                ' Lists the current year's periods above 0 with both dates present, in period
                ' order. These are the same rows OnGetPeriodCount counts.
                Return Me.CurrentTransfer.TranData(StrSQL)
            Case -1
                ' When the value is -1, no table is read and the periods come from the base class
                ' GetPeriodSQL in its iAll mode.
                Return Me.CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.iAll, 0))
            Case Else
                ' Any other value builds the periods from a fixed number of days each, read from
                ' FDaysPerPeriod.
                Dim DayPerPeriod As Integer = FormatValue(Me.OnGetKingDeeOption("FDaysPerPeriod"), iDataFormat.Int, 0)
                ' Zero, negative or unreadable values fall back to 25 days per period.
                If DayPerPeriod <= 0 Then DayPerPeriod = 25
                Return Me.CurrentTransfer.TranData(GetPeriodSQL(ePeriodType.Account, DayPerPeriod))
        End Select
    End Function

    ''' <summary>
    ''' Exports GLObj entries with class numbers above 0 as project items, leaving out the '*'
    ''' placeholder object. Level and detail are fixed at 1, so the receiver sees each item as a
    ''' detail item at level 1.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim StrSQL As String = ""
        ' With the flag False the list is flat and every parent code is empty. With it True the
        ' parent comes from FParentID.
        If Not Me.CurrentRowItem.ExpPara.Item(SupportMutiProject) Then
            StrSQL = "SELECT FClsID" & Me.AppendColName("ProjTypeCode")
            StrSQL &= vbCrLf & ",FObjID" & Me.AppendColName("ProjCode")
            StrSQL &= vbCrLf & ",FObjName " & Me.AppendColName("ProjName")
            StrSQL &= vbCrLf & ",''" & Me.AppendColName("ProjParentCode")
            StrSQL &= vbCrLf & ",1" & Me.AppendColName("ProjLevel")
            StrSQL &= vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")
            StrSQL &= vbCrLf & " FROM GLObj"
            StrSQL &= vbCrLf & " Where FClsID >0 "
            StrSQL &= vbCrLf & " and FObjID <> '*'"
            StrSQL &= vbCrLf & " order by 1,2"
        Else
            StrSQL = "SELECT FClsID" & Me.AppendColName("ProjTypeCode")
            StrSQL &= vbCrLf & ",FObjID" & Me.AppendColName("ProjCode")
            StrSQL &= vbCrLf & ",FObjName " & Me.AppendColName("ProjName")
            ' A '*' parent is mapped to the empty string, so top-level items look the same in both
            ' branches.
            StrSQL &= vbCrLf & ",iif(FParentID='*','',FParentID)" & Me.AppendColName("ProjParentCode")
            StrSQL &= vbCrLf & ",1" & Me.AppendColName("ProjLevel")
            StrSQL &= vbCrLf & ",1" & Me.AppendColName("ProjIsDetail")
            StrSQL &= vbCrLf & " FROM GLObj"
            StrSQL &= vbCrLf & " Where FClsID >0 "
            StrSQL &= vbCrLf & " and FObjID <> '*'"
            StrSQL &= vbCrLf & " order by 1,2"
        End If
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Project types are the GLCls classes with an ID above 0, exported as code and name and
    ''' ordered by ID. Their codes line up with the ProjTypeCode values from TransferProject.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "SELECT FClsID" & Me.AppendColName("ProjTypeCode")
        StrSQL &= vbCrLf & ",FClsName" & Me.AppendColName("ProjTypeName")
        StrSQL &= vbCrLf & " FROM GLCls "
        StrSQL &= vbCrLf & " Where FClsID>0 "
        StrSQL &= vbCrLf & " ORDER BY 1"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Exports the chart of accounts from GLAcct with category, balance direction, attached project
    ''' types and a foreign-currency code.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim StrSQL As String = ""
        Dim FMainSQL As String = ""
        StrSQL = "SELECT FAcctID" & Me.AppendColName("AcctCode")
        StrSQL &= vbCrLf & ",fAcctName" & Me.AppendColName("AcctName")
        ' The category is the first character of fGroup formatted with no decimals, so a group of
        ' 101 gives "1".
        StrSQL &= vbCrLf & ",left(format(fGroup,'0'),1)" & Me.AppendColName("AcctCate")
        ' A debit account ('D') maps to 1 and every other value to -1.
        StrSQL &= vbCrLf & ",iif(FDC='D',1,-1)" & Me.AppendColName("AcctDC")

        ' An account without FMutiCls counts as one project. Otherwise the count is the number of
        ' set flags, plus one when fClsID is above 3. With FCustomer and FDepartment set and
        ' fClsID 2 the count is 2.
        StrSQL &= vbCrLf & " ,iif(FMutiCls=false,1"
        StrSQL &= vbCrLf & " ,(0+iif(FCustomer=true,1,0)"
        StrSQL &= vbCrLf & " +iif(FDepartment=true,1,0)"
        StrSQL &= vbCrLf & " +iif(FEmployee=true,1,0)"
        StrSQL &= vbCrLf & " +iif(fClsID>3,1,0))"
        StrSQL &= vbCrLf & " )" & Me.AppendColName("AcctProjCount")
        ' Type codes 1, 2 and 3 stand for the customer, department and employee flags, and slot 4
        ' carries fClsID as text when it is above 3. These are the same class numbers
        ' TransferBalance uses to fill ProjCode1 to ProjCode4.
        StrSQL &= vbCrLf & " ,iif(FCustomer=true,'1',NULL)" & Me.AppendColName("AcctProjTypeCode1")
        StrSQL &= vbCrLf & " ,iif(FDepartment=true,'2',NULL)" & Me.AppendColName("AcctProjTypeCode2")
        StrSQL &= vbCrLf & " ,iif(FEmployee=true,'3',NULL)" & Me.AppendColName("AcctProjTypeCode3")
        StrSQL &= vbCrLf & " ,iif(fClsID > 3 ,CStr( fClsID),NULL)" & Me.AppendColName("AcctProjTypeCode4")
        StrSQL &= vbCrLf & ",FQtyAux" & Me.AppendColName("FX_SFSLHS")
        StrSQL &= vbCrLf & ",FUnit" & Me.AppendColName("FX_SLHSUnit")
        StrSQL &= vbCrLf & ",FRateAdj" & Me.AppendColName("FX_SFQMTH")
        ' When FForCy is '*' the currency is looked up in GLBal: the first code on that account
        ' that is neither '*' nor RMB. When no such row exists the result is Null. Other FForCy
        ' values are used as they are.
        StrSQL &= vbCrLf & ",iif( FForCy='*', (select top 1 FCyID from GLBal where GLBal.FAcctID = GLAcct.FAcctID and FCyID<>'*' and FCyID<>'RMB')  ,FForCy)" & Me.AppendColName("FX_WBBZ")
        StrSQL &= vbCrLf & " FROM GLAcct"
        StrSQL &= vbCrLf & " Order By 1 "
        Return Me.CurrentTransfer.TranData(StrSQL)


    End Function

    ''' <summary>
    ''' Exports opening balances for BegPeriod from GLBal, with quantities from GLQtyBal and
    ''' currency names from GLCy. Credit-side accounts have their amounts and quantities negated so
    ''' every balance is signed from the debit side.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim StrSQL As String = ""
        ' BoolFull is False only when the set's start year is at or after the exported year and
        ' the start period is not 1. With start period 4 and the export in the start year, the
        ' second branch adds the year-to-date totals. A later year, or a set starting in period 1,
        ' takes the first branch with zero totals.
        Dim BoolFull As Boolean = Not (Me.CurrentRowItem.AcctInfo_UseYear >= Me.CurrentRowItem.Year AndAlso Me.CurrentRowItem.AcctInfo_UseMonth <> 1)
        If BoolFull Then
            StrSQL = "SELECT a.FAcctID" & Me.AppendColName("AcctCode")
            StrSQL &= vbCrLf & ",iif(b.fClsID=1 , iif(b.fObjID='*',NULL,b.fObjID) ,NULL)" & Me.AppendColName("ProjCode1")
            StrSQL &= vbCrLf & ",iif(b.fClsID=2 , iif(b.fObjID='*',NULL,b.fObjID) ,NULL)" & Me.AppendColName("ProjCode2")
            StrSQL &= vbCrLf & ",iif(b.fClsID=3 , iif(b.fObjID='*',NULL,b.fObjID) ,NULL)" & Me.AppendColName("ProjCode3")
            StrSQL &= vbCrLf & ",iif(b.fClsID>3 , iif(b.fObjID='*',NULL,b.fObjID) ,NULL)" & Me.AppendColName("ProjCode4")
            ' FX_BAmount_s is the row's own begin balance, which may be in foreign currency,
            ' signed by the account's direction.
            StrSQL &= vbCrLf & ",iif(a.fDC='C',-b.FBegBal,b.FBegBal)" & Me.AppendColName("FX_BAmount_s")
            StrSQL &= vbCrLf & ",iif(a.fDC='C',-q.FBegQty,q.FBegQty) " & Me.AppendColName("BegQty")
            StrSQL &= vbCrLf & ",b.FCyID" & Me.AppendColName("FX_CurNO")
            StrSQL &= vbCrLf & ",c.FCyName" & Me.AppendColName("FX_CurName")

            ' For RMB rows BegBal equals the row's own balance. For other currencies it is taken
            ' from the FBase=true row with the same account, period, object, class and currency,
            ' signed the same way.
            StrSQL &= vbCrLf & ",iif(b.FCyID='RMB'"
            StrSQL &= vbCrLf & "               ,iif(a.fDC='C',-b.FBegBal,b.FBegBal)"
            StrSQL &= vbCrLf & "               ,(select top 1 iif(a.fDC='C',-x.FBegBal,x.FBegBal) from GLBal x "
            StrSQL &= vbCrLf & "                                               where x.fAcctID=b.fAcctID and x.fPeriod=b.fPeriod "
            StrSQL &= vbCrLf & "                                               and x.fObjID=b.fObjID and x.fClsID=b.fClsID  and x.FCyID=b.FCyID and x.FBase=true"
            StrSQL &= vbCrLf & "                )"
            StrSQL &= vbCrLf & "      )" & Me.AppendColName("BegBal")

            ' On this branch every accumulated total is exported as the constant 0.
            StrSQL &= vbCrLf & ",0" & Me.AppendColName("FX_LJ_JF")  '本期累计借方,
            StrSQL &= vbCrLf & ",0" & Me.AppendColName("FX_LJ_DF")  '本期累计贷方,
            StrSQL &= vbCrLf & ",0" & Me.AppendColName("FX_LJ_JF_WB")  '本期累计外币借方,
            StrSQL &= vbCrLf & ",0" & Me.AppendColName("FX_LJ_DF_WB")  '本期累计外币贷方,
            StrSQL &= vbCrLf & ",0" & Me.AppendColName("FX_LJ_JF_SL")  '本期累计数量借方,
            StrSQL &= vbCrLf & ",0" & Me.AppendColName("FX_LJ_DF_SL")  '本期累计数量贷方,
            ' GLQtyBal is joined on account, period, object and class but not on currency, so each
            ' currency row of an account picks up the same quantity row.
            StrSQL &= vbCrLf & " from ((GLAcct a"
            StrSQL &= vbCrLf & " left JOIN GLBal b on b.fAcctID=a.fAcctID) "
            StrSQL &= vbCrLf & " Left JOIN GLQtyBal q on b.fAcctID=q.fAcctID and b.fPeriod=q.fPeriod and b.fObjID = q.fObjID and b.fClsID=q.fClsID"
            StrSQL &= vbCrLf & " ) left join GLCy c on b.FCyID=c.FCyID"
            ' Only rows of the row item's begin period are exported. BegPeriod is concatenated as
            ' a number.
            StrSQL &= vbCrLf & " Where b.fPeriod=" & Me.CurrentRowItem.BegPeriod
            ' Only FBase=0 rows are exported. The base-currency figures reach the output through
            ' the correlated subqueries, not as rows of their own.
            StrSQL &= vbCrLf & " and b.FBase=0 "
            ' The '*' currency rows are left out. The '*' object rows are kept only for class 0,
            ' so each account has one row without projects plus one row per real object.
            StrSQL &= vbCrLf & " and b.fCyID<>'*' and (b.fObjID<>'*' or b.fClsID=0) "
            StrSQL &= vbCrLf & " ORDER BY 1,2"
            Return Me.CurrentTransfer.TranData(StrSQL)
        Else
            StrSQL = "SELECT a.FAcctID" & Me.AppendColName("AcctCode")
            ' The flag decides whether project codes are split into four class slots or folded
            ' into a single ProjCode1 column.
            Dim ExCls As Boolean = Me.CurrentRowItem.ExpPara.Item(SupportMutiProject)
            If ExCls Then
                StrSQL &= vbCrLf & ",iif(b.fClsID=1 , iif(b.fObjID='*',NULL,b.fObjID) ,NULL)" & Me.AppendColName("ProjCode1")
                StrSQL &= vbCrLf & ",iif(b.fClsID=2 , iif(b.fObjID='*',NULL,b.fObjID) ,NULL)" & Me.AppendColName("ProjCode2")
                StrSQL &= vbCrLf & ",iif(b.fClsID=3 , iif(b.fObjID='*',NULL,b.fObjID) ,NULL)" & Me.AppendColName("ProjCode3")
                StrSQL &= vbCrLf & ",iif(b.fClsID>3 , iif(b.fObjID='*',NULL,b.fObjID) ,NULL)" & Me.AppendColName("ProjCode4")
            Else
                ' Without the flag, any non-zero class puts its object into ProjCode1, so the
                ' receiver sees at most one project per balance row.
                StrSQL &= vbCrLf & ",iif(b.fClsID<>0 , iif(b.fObjID='*',NULL,b.fObjID) ,NULL)" & Me.AppendColName("ProjCode1")
            End If
            StrSQL &= vbCrLf & ",iif(a.fDC='C',-b.FBegBal,b.FBegBal)" & Me.AppendColName("FX_BAmount_s")
            StrSQL &= vbCrLf & ",iif(a.fDC='C',-q.FBegQty,q.FBegQty) " & Me.AppendColName("BegQty")
            StrSQL &= vbCrLf & ",b.FCyID" & Me.AppendColName("FX_CurNO")
            StrSQL &= vbCrLf & ",c.FCyName" & Me.AppendColName("FX_CurName")

            StrSQL &= vbCrLf & ",iif(b.FCyID='RMB'"
            StrSQL &= vbCrLf & "               ,iif(a.fDC='C',-b.FBegBal,b.FBegBal)"
            StrSQL &= vbCrLf & "               ,(select top 1 iif(a.fDC='C',-x.FBegBal,x.FBegBal) from GLBal x "
            StrSQL &= vbCrLf & "                                               where x.fAcctID=b.fAcctID and x.fPeriod=b.fPeriod "
            StrSQL &= vbCrLf & "                                               and x.fObjID=b.fObjID and x.fClsID=b.fClsID  and x.FCyID=b.FCyID and x.FBase=true"
            StrSQL &= vbCrLf & "                )"
            StrSQL &= vbCrLf & "      )" & Me.AppendColName("BegBal")
            ' Year-to-date totals come from the period 1 row with the same account, object, class
            ' and currency, picked by key, not by the exported period. The row's own FBase gives the
            ' foreign totals; the base-currency totals, as BegBal, take the FBase=true row unless
            ' the currency is RMB.
            StrSQL &= vbCrLf & ",(select x.FYtdDebit from GLBal x where x.fAcctID=b.fAcctID and x.fPeriod=1 and x.fObjID=b.fObjID and x.fClsID=b.fClsID  and x.FCyID=b.FCyID and x.FBase=b.FBase)" & Me.AppendColName("FX_LJ_JF_WB")  '本期累计外币借方,
            ' Credit counterpart of the foreign-side debit total above, read from the same period
            ' 1 row.
            StrSQL &= vbCrLf & ",(select x.FYtdCredit from GLBal x where x.fAcctID=b.fAcctID and x.fPeriod=1 and x.fObjID=b.fObjID and x.fClsID=b.fClsID  and x.FCyID=b.FCyID and x.FBase=b.FBase)" & Me.AppendColName("FX_LJ_DF_WB")  '本期累计外币贷方,
            ' For RMB rows the base debit total is the row's own period 1 total. For other
            ' currencies it comes from the FBase=true row, matching how BegBal is built.
            StrSQL &= vbCrLf & ",iif(b.FCyID='RMB'"
            StrSQL &= vbCrLf & "               ,(select x.FYtdDebit from GLBal x where x.fAcctID=b.fAcctID and x.fPeriod=1 and x.fObjID=b.fObjID and x.fClsID=b.fClsID  and x.FCyID=b.FCyID and x.FBase=b.FBase)"
            StrSQL &= vbCrLf & "               ,(select top 1 FYtdDebit from GLBal x "
            StrSQL &= vbCrLf & "                                       where x.fAcctID=b.fAcctID and x.fPeriod=1 "
            StrSQL &= vbCrLf & "                                       and x.fObjID=b.fObjID and x.fClsID=b.fClsID  and x.FCyID=b.FCyID and x.FBase=true"
            StrSQL &= vbCrLf & "                )"
            StrSQL &= vbCrLf & "      )" & Me.AppendColName("FX_LJ_JF")  '本期累计借方,
            StrSQL &= vbCrLf & ",iif(b.FCyID='RMB'"
            StrSQL &= vbCrLf & "               ,(select x.FYtdCredit from GLBal x where x.fAcctID=b.fAcctID and x.fPeriod=1 and x.fObjID=b.fObjID and x.fClsID=b.fClsID  and x.FCyID=b.FCyID and x.FBase=b.FBase)"
            StrSQL &= vbCrLf & "               ,(select top 1 FYtdCredit from GLBal x "
            StrSQL &= vbCrLf & "                                       where x.fAcctID=b.fAcctID and x.fPeriod=1 "
            StrSQL &= vbCrLf & "                                       and x.fObjID=b.fObjID and x.fClsID=b.fClsID  and x.FCyID=b.FCyID and x.FBase=true"
            StrSQL &= vbCrLf & "                )"
            StrSQL &= vbCrLf & "      )" & Me.AppendColName("FX_LJ_DF")  '本期累计贷方,
            ' Quantity year-to-date totals come from the GLQtyBal period 1 row with the same
            ' account, object and class as the joined quantity row. They are Null when that row
            ' has no quantity data.
            StrSQL &= vbCrLf & ",(select x.FYtdDebit from GLQtyBal x where x.fAcctID=q.fAcctID and x.fPeriod=1 and x.fObjID=q.fObjID and x.fClsID=q.fClsID )" & Me.AppendColName("FX_LJ_JF_SL")  '本期累计数量借方,
            StrSQL &= vbCrLf & ",(select x.FYtdCredit from GLQtyBal x where x.fAcctID=q.fAcctID and x.fPeriod=1 and x.fObjID=q.fObjID and x.fClsID=q.fClsID)" & Me.AppendColName("FX_LJ_DF_SL")  '本期累计数量贷方,
            StrSQL &= vbCrLf & " from ((GLAcct a"
            StrSQL &= vbCrLf & " left JOIN GLBal b on b.fAcctID=a.fAcctID) "
            StrSQL &= vbCrLf & " Left JOIN GLQtyBal q on b.fAcctID=q.fAcctID and b.fPeriod=q.fPeriod and b.fObjID = q.fObjID and b.fClsID=q.fClsID"
            StrSQL &= vbCrLf & " ) left join GLCy c on b.FCyID=c.FCyID"
            StrSQL &= vbCrLf & " Where b.fPeriod=" & Me.CurrentRowItem.BegPeriod
            StrSQL &= vbCrLf & " and b.FBase=0 "
            StrSQL &= vbCrLf & " and b.fCyID<>'*' and (b.fObjID<>'*' or b.fClsID=0) "
            StrSQL &= vbCrLf & " ORDER BY 1,2"
            Return Me.CurrentTransfer.TranData(StrSQL)
        End If
    End Function
    ''' <summary>
    ''' Exports one row per account and period over BegPeriod to EndPeriod, with begin balance and
    ''' quantity plus the period's debit and credit amounts and quantities.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "SELECT a.FAcctID" & Me.AppendColName("Code")
        StrSQL &= vbCrLf & ",b.FPeriod" & Me.AppendColName("IntPeriod")
        ' Begin balance and quantity are negated for credit accounts, while the debit and credit
        ' columns keep their stored signs.
        StrSQL &= vbCrLf & ",iif(a.fDC='C',-b.FBegBal,b.FBegBal)" & Me.AppendColName("BegBal")
        StrSQL &= vbCrLf & ",iif(a.fDC='C',-q.FBegQty,q.FBegQty) " & Me.AppendColName("BegQty")
        StrSQL &= vbCrLf & ",b.FDebit" & Me.AppendColName("DebitBal")
        StrSQL &= vbCrLf & ",b.FCredit" & Me.AppendColName("CreditBal")
        StrSQL &= vbCrLf & ",q.FDebit" & Me.AppendColName("DebitQty")
        StrSQL &= vbCrLf & ",q.FCredit" & Me.AppendColName("CreditQty")
        StrSQL &= vbCrLf & " from (GLAcct a"
        StrSQL &= vbCrLf & " left JOIN GLBal b on b.fAcctID=a.fAcctID) "
        StrSQL &= vbCrLf & " Left JOIN GLQtyBal q on b.fAcctID=q.fAcctID and b.fPeriod=q.fPeriod and b.fObjID = q.fObjID and b.fClsID=q.fClsID"
        StrSQL &= vbCrLf & " Where b.fPeriod BETWEEN " & Me.CurrentRowItem.BegPeriod & " AND " & Me.CurrentRowItem.EndPeriod
        StrSQL &= vbCrLf & " and b.FBase=0 "
        ' Only account-level totals are read: currency '*' and class 0, so no project or currency
        ' rows are counted twice.
        StrSQL &= vbCrLf & " and b.fCyID='*' and b.fClsID=0 "
        StrSQL &= vbCrLf & " ORDER BY 1,2"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Exports undeleted GLVch entries from BegPeriod to EndPeriod, one row per entry, ordered by
    ''' period, group, number and entry so the entries of each voucher stay together in sequence.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim StrSQL As String = ""
        ' Flag is always exported as Null.
        StrSQL = "SELECT null" & Me.AppendColName("Flag")
        StrSQL &= vbCrLf & ",v.FDate" & Me.AppendColName("MakeDate")
        StrSQL &= vbCrLf & ",v.fPeriod" & Me.AppendColName("IntPeriod")
        StrSQL &= vbCrLf & ",v.FGroup" & Me.AppendColName("VchGroup")
        StrSQL &= vbCrLf & ",v.FNum" & Me.AppendColName("GroupNum")
        StrSQL &= vbCrLf & ",v.FAttachment" & Me.AppendColName("AttachmentCount")
        StrSQL &= vbCrLf & ",v.FAcctID" & Me.AppendColName("AcctCode")
        ' Vouchers with module 'GL' get state 1 and those from any other module get 0.
        StrSQL &= vbCrLf & ",iif(v.FModule='GL',1,0)" & Me.AppendColName("FX_VchState")
        StrSQL &= vbCrLf & ",v.FCustID" & Me.AppendColName("ProjCode1")
        StrSQL &= vbCrLf & ",v.FDeptID" & Me.AppendColName("ProjCode2")
        StrSQL &= vbCrLf & ",v.FEmplID" & Me.AppendColName("ProjCode3")
        ' Slots 1 to 3 come from fixed customer, department and employee fields. Slot 4 takes
        ' FObjID only when the class is above 3 and is an empty string otherwise.
        StrSQL &= vbCrLf & ",iif(v.FClsID>3,v.FObjID,'')" & Me.AppendColName("ProjCode4")

        StrSQL &= vbCrLf & ",v.FExp" & Me.AppendColName("Summary")
        StrSQL &= vbCrLf & ",v.FDebit" & Me.AppendColName("DebitBal")
        StrSQL &= vbCrLf & ",v.FCredit" & Me.AppendColName("CreditBal")
        ' The single quantity field goes to DebitQty when the entry has a debit amount and to
        ' CreditQty when it has a credit amount. An entry with neither gets 0 on both sides.
        StrSQL &= vbCrLf & ",iif(v.FDebit<>0 ,v.FQty,0)" & Me.AppendColName("DebitQty")
        StrSQL &= vbCrLf & ",iif(v.FCredit<>0,v.FQty,0)" & Me.AppendColName("CreditQty")
        StrSQL &= vbCrLf & ",v.FPreparer " & Me.AppendColName("MakeUser")
        StrSQL &= vbCrLf & ",v.FCyID" & Me.AppendColName("FX_CurNO")
        StrSQL &= vbCrLf & ",c.FCyName" & Me.AppendColName("FX_CurName")

        StrSQL &= vbCrLf & ",v.FExchRate" & Me.AppendColName("FX_Rate")
        StrSQL &= vbCrLf & ",''" & Me.AppendColName("FX_UnitID")
        StrSQL &= vbCrLf & ",v.FPrice" & Me.AppendColName("FX_Price")
        StrSQL &= vbCrLf & ",v.FFcyAmt" & Me.AppendColName("FX_Amount_s")
        StrSQL &= vbCrLf & " FROM GLVch v left join GLCy c on v.FCyID=c.FCyID"
        StrSQL &= vbCrLf & " Where v.fPeriod Between " & Me.CurrentRowItem.BegPeriod & " and " & Me.CurrentRowItem.EndPeriod
        StrSQL &= vbCrLf & " and v.FDeleted=0 "
        StrSQL &= vbCrLf & " Order by v.fPeriod,v.FGroup,v.FNum,v.FEntryID"
        Return Me.CurrentTransfer.TranData(StrSQL)

    End Function

    ''' <summary>
    ''' Inventory categories are the distinct accounts referenced by items. The inner join drops
    ''' items whose account is not in GLAcct, and empty account codes are filtered out.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "SELECT DISTINCT ICItem.FAcctID" & Me.AppendColName("ICCode")
        StrSQL &= vbCrLf & ",GLAcct.fAcctName " & Me.AppendColName("ICName")
        StrSQL &= vbCrLf & " From ICItem inner join  GLAcct on GLAcct.FAcctID = ICItem.FAcctID "
        StrSQL &= vbCrLf & " WHERE ICItem.FAcctID<>'' "
        StrSQL &= vbCrLf & " Order by ICItem.FAcctID "
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Passes an empty query string to TranData and builds no select.
    ''' </summary>
    Protected Overrides Function TransferICType() As Boolean
        Dim StrSQL As String = ""
        Return Me.CurrentTransfer.TranData(StrSQL)

    End Function
    ''' <summary>
    ''' Exports every item with a non-empty ID. Type code and the three prices are constants, and
    ''' the category is the item's account, which matches the codes from TransferICCate.
    ''' </summary>
    Protected Overrides Function TransferICItem() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "SELECT distinct ICItem.FItemID" & Me.AppendColName("ICItemCode")
        StrSQL &= vbCrLf & ",ICItem.fItemName" & Me.AppendColName("ICItemName")
        StrSQL &= vbCrLf & ",ICItem.FAcctID" & Me.AppendColName("ICCateCode")
        StrSQL &= vbCrLf & ",''" & Me.AppendColName("ICTypeCode")
        StrSQL &= vbCrLf & ",ICItem.FModel" & Me.AppendColName("ICItemModel")
        StrSQL &= vbCrLf & ",ICItem.FUnit" & Me.AppendColName("ICItemUnit")
        StrSQL &= vbCrLf & ",0" & Me.AppendColName("PlanPrice")
        StrSQL &= vbCrLf & ",0" & Me.AppendColName("SalePrice")
        StrSQL &= vbCrLf & ",0" & Me.AppendColName("BuyPrice")
        ' FTrack is mapped by nested IIf: 0 gives 3, 1 gives 2, 2 gives 4, 3 gives 5, 4 gives 6
        ' and 5 gives 1. Any other value falls through to 2.
        StrSQL &= vbCrLf & ",iif(ICItem.FTrack=0,3"
        StrSQL &= vbCrLf & ",iif(ICItem.FTrack=1,2"
        StrSQL &= vbCrLf & ",iif(ICItem.FTrack=2,4"
        StrSQL &= vbCrLf & ",iif(ICItem.FTrack=3,5"
        StrSQL &= vbCrLf & ",iif(ICItem.FTrack=4,6"
        StrSQL &= vbCrLf & ",iif(ICItem.FTrack=5,1,2)))))) " & Me.AppendColName("PriceFlag")
        StrSQL &= vbCrLf & " FROM ICItem "
        StrSQL &= vbCrLf & " WHERE ICItem.FItemID<>'' "
        StrSQL &= vbCrLf & " Order by 1"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Warehouses with ID 0 are left out. TransferICBal only keeps FStockID=0 balance rows, so
    ''' those balances carry no warehouse.
    ''' </summary>
    Protected Overrides Function TransferICStock() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "SELECT distinct FStockID" & Me.AppendColName("ICStockCode")
        StrSQL &= vbCrLf & ",FStockName" & Me.AppendColName("ICStockName")
        StrSQL &= vbCrLf & " FROM ICStock  "
        StrSQL &= vbCrLf & " Where FStockID<>0 "
        StrSQL &= vbCrLf & " Order by FStockID"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Builds one business type per distinct ICVch fType. Only types that occur in vouchers are
    ''' exported.
    ''' </summary>
    Protected Overrides Function TransferICBussType() As Boolean
        Dim StrSQL As String = ""
        ' The code is fType shifted by 20000, so -10 gives 19990 and 10000 gives 30000.
        ' TransferICList applies the same shift, and both must change together for voucher types
        ' to match.
        StrSQL = "Select fType + 20000" & Me.AppendColName("ICBussCode")
        ' Each known fType gets its own label through nested IIf, and any value not listed falls
        ' to the last label.
        StrSQL &= vbCrLf & ",iif(fType=0 ,'调拨'"
        StrSQL &= vbCrLf & ",iif(fType=10 ,'外购入库单'"
        StrSQL &= vbCrLf & ",iif(fType=30 ,'自制收货'"
        StrSQL &= vbCrLf & ",iif(fType=1000 ,'其他收货'"
        StrSQL &= vbCrLf & ",iif(fType=10000 ,'外购退货'"
        StrSQL &= vbCrLf & ",iif(fType=-10 ,'销售出库'"
        StrSQL &= vbCrLf & ",iif(fType=-30 ,'生产领料'"
        StrSQL &= vbCrLf & ",iif(fType=-40 ,'盘亏'"
        StrSQL &= vbCrLf & ",iif(fType=-1000 ,'其他发货'"
        StrSQL &= vbCrLf & ",iif(fType=-10000 ,'销售退货'"
        StrSQL &= vbCrLf & ",iif(fType=-10030 ,'生产退料'"
        StrSQL &= vbCrLf & ",'盘盈入库')))))))))))" & Me.AppendColName("ICBussName")
        ' fType 0 gives flag 2, positive types give 0 and negative types give 1.
        StrSQL &= vbCrLf & ",iif(fType=0 ,2 ,iif(fType>0,0,1))" & Me.AppendColName("ICBussTypeFlag")
        StrSQL &= vbCrLf & " from ICVch"
        StrSQL &= vbCrLf & " group by fType"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Sums ICBal per period and item over BegPeriod to EndPeriod, using only rows with FStockID 0,
    ''' so one row per item and period reaches the receiver.
    ''' </summary>
    Protected Overrides Function TransferICBal() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "SELECT ICBal.FPeriod" & Me.AppendColName("ICBalPeriod")
        StrSQL &= vbCrLf & ",ICBal.FItemID" & Me.AppendColName("ICItemCode")
        StrSQL &= vbCrLf & ",SUM(ICBal.FBegQty)" & Me.AppendColName("ICBegQty")
        StrSQL &= vbCrLf & ",SUM(ICBal.FBegBal)" & Me.AppendColName("ICBegBal")
        StrSQL &= vbCrLf & ",SUM(ICBal.FYtdReceive)" & Me.AppendColName("ICSumRecQty")
        StrSQL &= vbCrLf & ",SUM(ICBal.FYtdDebit)" & Me.AppendColName("ICSumRecBal")
        StrSQL &= vbCrLf & ",SUM(ICBal.FYtdSend)" & Me.AppendColName("ICSumSendQty")
        StrSQL &= vbCrLf & ",SUM(ICBal.FYtdCredit)" & Me.AppendColName("ICSumSendBal")
        StrSQL &= vbCrLf & ",SUM(ICBal.FReceive)" & Me.AppendColName("ICRecQty")
        StrSQL &= vbCrLf & ",SUM(ICBal.FDebit)" & Me.AppendColName("ICRecBal")
        StrSQL &= vbCrLf & ",SUM(ICBal.FSend)" & Me.AppendColName("ICSendQty")
        StrSQL &= vbCrLf & ",SUM(ICBal.FCredit)" & Me.AppendColName("ICSendBal")
        StrSQL &= vbCrLf & ",SUM(ICBal.FEndQty)" & Me.AppendColName("ICEndQty")
        StrSQL &= vbCrLf & ",SUM(ICBal.FEndBal)" & Me.AppendColName("ICEndBal")
        StrSQL &= vbCrLf & ",SUM(ICBal.FBegDiff)" & Me.AppendColName("ICBegDiff")
        ' Year-to-date receive and send differences, the period send difference and the end
        ' difference are constants 0. Only the begin and receive differences come from the table.
        StrSQL &= vbCrLf & ",0" & Me.AppendColName("ICSumRecDiff")
        StrSQL &= vbCrLf & ",0" & Me.AppendColName("ICSumSendDiff")
        StrSQL &= vbCrLf & ",SUM(ICBal.FReceiveDiff)" & Me.AppendColName("ICRecDiff")
        StrSQL &= vbCrLf & ",0" & Me.AppendColName("ICSendDiff")
        StrSQL &= vbCrLf & ",0 " & Me.AppendColName("ICEndDiff")
        StrSQL &= vbCrLf & " FROM ICBal "
        StrSQL &= vbCrLf & " WHERE (ICBal.fPeriod Between " & Me.CurrentRowItem.BegPeriod & " and " & Me.CurrentRowItem.EndPeriod & " ) and ICBal.FStockID=0 "
        StrSQL &= vbCrLf & " GROUP BY ICBal.FPeriod,ICBal.FItemID "
        StrSQL &= vbCrLf & " ORDER BY ICBal.FPeriod,ICBal.FItemID "
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Exports inventory voucher lines: each ICVch header joined to its ICVchEntry rows, with
    ''' customer names from GLObj, over BegPeriod to EndPeriod.
    ''' </summary>
    Protected Overrides Function TransferICList() As Boolean
        Dim StrSQL As String = ""
        ' The list ID packs period and voucher number into one value, so period 3 and number 45
        ' give 30000045. IDs stay distinct while numbers remain below 10000000.
        StrSQL = "SELECT ICVch.FPeriod * 10000000 + ICVch.FNum" & Me.AppendColName("ICListID")
        StrSQL &= vbCrLf & ",ICVch.FType + 20000" & Me.AppendColName("ICTypeCode")
        StrSQL &= vbCrLf & ",ICVch.FNoteNum" & Me.AppendColName("ICListNo")
        StrSQL &= vbCrLf & ",ICVch.FDate" & Me.AppendColName("ICListDate")
        StrSQL &= vbCrLf & ",ICVch.FStockID" & Me.AppendColName("ICStockCode")
        StrSQL &= vbCrLf & ",ICVch.FFromStockID " & Me.AppendColName("ICSendStockCode")
        StrSQL &= vbCrLf & ",iif(GLObj.fClsID=1,GLObj.FObjName,'')" & Me.AppendColName("ICCustomName")
        StrSQL &= vbCrLf & ",ICVchEntry.FItemID" & Me.AppendColName("ICItemCode")
        StrSQL &= vbCrLf & ",ICVchEntry.FUnitCost" & Me.AppendColName("ICPrice")
        ' Types 10000, -10000 and -10030 multiply quantity, amount and planned amount by -1. Every
        ' other type keeps the stored signs.
        StrSQL &= vbCrLf & ",ICVchEntry.FQty * iif(ICVch.FType = 10000 or ICVch.FType = -10000 or ICVch.FType = -10030 , -1 ,1)" & Me.AppendColName("ICQty")
        StrSQL &= vbCrLf & ",ICVchEntry.FAmount * iif(ICVch.FType = 10000 or ICVch.FType = -10000 or ICVch.FType = -10030 ,-1 ,1)" & Me.AppendColName("ICAmount")
        StrSQL &= vbCrLf & ",ICVchEntry.FPlannedCost" & Me.AppendColName("ICPlanPrice")
        StrSQL &= vbCrLf & ",ICVchEntry.FQty * ICVchEntry.FPlannedCost * iif(ICVch.FType = 10000 or ICVch.FType = -10000 or ICVch.FType = -10030 ,-1 ,1)" & Me.AppendColName("ICPlanAmount")
        StrSQL &= vbCrLf & ",ICVch.FExp " & Me.AppendColName("ICSummary")
        StrSQL &= vbCrLf & ",ICVch.FPreparer" & Me.AppendColName("ICMaker")
        ' The RIGHT JOIN keeps vouchers with no matching GLObj. The name is filled only for class
        ' 1 objects and is empty otherwise.
        StrSQL &= vbCrLf & " FROM (GLObj RIGHT JOIN ICVch ON (GLObj.FObjID = ICVch.FObjID) AND (GLObj.FClsID = ICVch.FClsID)) "
        ' Entries are matched on number and period together, since a voucher number alone is not
        ' enough to join header and lines here.
        StrSQL &= vbCrLf & " INNER JOIN ICVchEntry ON (ICVch.FNum = ICVchEntry.FNum) AND (ICVch.FPeriod = ICVchEntry.FPeriod) "
        StrSQL &= vbCrLf & " WHERE (ICVch.fPeriod between " & Me.CurrentRowItem.BegPeriod & " and " & Me.CurrentRowItem.EndPeriod & ") "
        StrSQL &= vbCrLf & " Order by ICVch.FPeriod, ICVch.FNum,ICVchEntry.FEntryID"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Exports purchase bill lines over BegPeriod to EndPeriod. ICBuyID is Null, and lines come out
    ''' grouped by bill in entry order.
    ''' </summary>
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "SELECT NULL" & Me.AppendColName("ICBuyID")
        StrSQL &= vbCrLf & ",m.fDate" & Me.AppendColName("ICBuyDate")
        ' Any bill type whose absolute value is above 9999 is treated as a return. The same test
        ' negates quantity, amount and tax below.
        StrSQL &= vbCrLf & ",iif(ABS(m.fType)>9999,'退货','采购')" & Me.AppendColName("ICBuyCate")
        StrSQL &= vbCrLf & ",m.fBillID" & Me.AppendColName("ICListNO")
        StrSQL &= vbCrLf & ",m.FInvoiceNoteNum" & Me.AppendColName("ICInvoice")
        StrSQL &= vbCrLf & ",o.FObjName" & Me.AppendColName("ICCustomer")
        StrSQL &= vbCrLf & ",c.fCyName" & Me.AppendColName("ICCurrency")
        StrSQL &= vbCrLf & ",m.FExchRate" & Me.AppendColName("ICExchangeRate")
        StrSQL &= vbCrLf & ",b.FItemID" & Me.AppendColName("ICItemCode")
        StrSQL &= vbCrLf & ",b.fQty * iif(ABS(m.fType)>9999,-1,1)" & Me.AppendColName("ICQty")
        StrSQL &= vbCrLf & ",i.FUnit" & Me.AppendColName("ICUnit")
        StrSQL &= vbCrLf & ",b.FTaxPrice" & Me.AppendColName("ICPrice")
        ' The exported amount includes tax, consistent with using FTaxPrice as the price and
        ' ICHasTax fixed at 1.
        StrSQL &= vbCrLf & ",(b.FAmount + b.FTax) * iif(ABS(m.fType)>9999,-1,1)" & Me.AppendColName("ICAmount")
        StrSQL &= vbCrLf & ",1" & Me.AppendColName("ICHasTax")
        ' The stored rate is divided by 10000, so 1700 becomes 0.17.
        StrSQL &= vbCrLf & ",b.FTaxRate/10000" & Me.AppendColName("ICTaxRate")
        StrSQL &= vbCrLf & ",b.FTax * iif(ABS(m.fType)>9999,-1,1)" & Me.AppendColName("ICTaxAmount")
        StrSQL &= vbCrLf & ",m.FExp " & Me.AppendColName("ICMemo")
        StrSQL &= vbCrLf & ",m.FOldBillID" & Me.AppendColName("ICBefListNO")
        StrSQL &= vbCrLf & ",''" & Me.AppendColName("ICMaker")
        StrSQL &= vbCrLf & " FROM (((ICBill m"
        StrSQL &= vbCrLf & " Inner join ICBillEntry b on m.FBillID=b.FBillID)"
        StrSQL &= vbCrLf & " Left Join ICItem i ON b.FItemID = i.FItemID)"
        StrSQL &= vbCrLf & " Left Join GLCy c ON m.FCyID = c.FCyID)"
        ' The vendor name is matched on both object ID and class. A bill with no matching vendor,
        ' item or currency still appears because these are left joins.
        StrSQL &= vbCrLf & " Left Join GLObj o ON (o.FObjID = m.FVendorID) AND (o.FClsID = m.FVendorClsID)"
        StrSQL &= vbCrLf & " WHERE m.fPeriod between " & Me.CurrentRowItem.BegPeriod & " and " & Me.CurrentRowItem.EndPeriod
        StrSQL &= vbCrLf & " Order by m.FPeriod, m.FBillID,b.FEntryID"
        Return Me.CurrentTransfer.TranData(StrSQL)

    End Function
    ''' <summary>
    ''' Mirrors TransferIC_Buy for sales invoices: same columns, the same return test and sign
    ''' handling, and tax included in the amount.
    ''' </summary>
    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "SELECT NULL" & Me.AppendColName("ICSaleID")
        StrSQL &= vbCrLf & ",m.fDate" & Me.AppendColName("ICSaleDate")
        StrSQL &= vbCrLf & ",iif(ABS(m.fType)>9999,'退货','销售')" & Me.AppendColName("ICSaleCate")
        StrSQL &= vbCrLf & ",m.FInvoiceID" & Me.AppendColName("ICListNO")
        StrSQL &= vbCrLf & ",m.FInvoiceNoteNum" & Me.AppendColName("ICInvoice")
        StrSQL &= vbCrLf & ",o.FObjName" & Me.AppendColName("ICCustomer")
        StrSQL &= vbCrLf & ",c.fCyName" & Me.AppendColName("ICCurrency")
        StrSQL &= vbCrLf & ",m.FExchRate" & Me.AppendColName("ICExchangeRate")
        StrSQL &= vbCrLf & ",b.FItemID" & Me.AppendColName("ICItemCode")
        StrSQL &= vbCrLf & ",b.fQty * iif(ABS(m.fType)>9999,-1,1)" & Me.AppendColName("ICQty")
        StrSQL &= vbCrLf & ",i.FUnit" & Me.AppendColName("ICUnit")
        StrSQL &= vbCrLf & ",b.FTaxPrice" & Me.AppendColName("ICPrice")
        StrSQL &= vbCrLf & ",(b.FAmount + b.FTax) * iif(ABS(m.fType)>9999,-1,1)" & Me.AppendColName("ICAmount")
        StrSQL &= vbCrLf & ",1" & Me.AppendColName("ICHasTax")
        StrSQL &= vbCrLf & ",b.FTaxRate/10000" & Me.AppendColName("ICTaxRate")
        StrSQL &= vbCrLf & ",b.FTax * iif(ABS(m.fType)>9999,-1,1)" & Me.AppendColName("ICTaxAmount")
        StrSQL &= vbCrLf & ",m.FExp " & Me.AppendColName("ICMemo")
        StrSQL &= vbCrLf & ",m.FOldInvoiceID" & Me.AppendColName("ICBefListNO")
        StrSQL &= vbCrLf & ",''" & Me.AppendColName("ICMaker")
        StrSQL &= vbCrLf & " FROM (((ICInvoice m"
        StrSQL &= vbCrLf & " Inner join ICInvoiceEntry b on m.FInvoiceID=b.FInvoiceID)"
        StrSQL &= vbCrLf & " Left Join ICItem i ON b.FItemID = i.FItemID)"
        StrSQL &= vbCrLf & " Left Join GLCy c ON m.FCyID = c.FCyID)"
        ' The customer name is matched on FCustID and FCustClsID together.
        StrSQL &= vbCrLf & " Left Join GLObj o ON (o.FObjID = m.FCustID) AND (o.FClsID = m.FCustClsID)"
        StrSQL &= vbCrLf & " WHERE m.fPeriod between " & Me.CurrentRowItem.BegPeriod & " and " & Me.CurrentRowItem.EndPeriod
        StrSQL &= vbCrLf & " Order by m.FPeriod, m.FInvoiceID,b.FEntryID"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function

    ''' <summary>
    ''' Exports one row per employee, period and payroll item value, over BegPeriod to EndPeriod.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "select p.FPeriod" & Me.AppendColName("WageMonth")
        StrSQL &= vbCrLf & ",p.FEmpID" & Me.AppendColName("UserCode")
        StrSQL &= vbCrLf & ",o.FObjName" & Me.AppendColName("UserName")
        StrSQL &= vbCrLf & ",g.FEmpGroupName" & Me.AppendColName("UserType")
        StrSQL &= vbCrLf & ",1" & Me.AppendColName("HasTax")
        StrSQL &= vbCrLf & ",i.FItemName" & Me.AppendColName("ItemName")
        StrSQL &= vbCrLf & ",p.FData" & Me.AppendColName("ItemValue")
        StrSQL &= vbCrLf & " from (((PAData p"
        ' Every join is inner, so a value missing its item, employee, group or GLObj entry is
        ' dropped.
        StrSQL &= vbCrLf & " inner join PAItem i on i.FItemID=p.FItemID )"
        StrSQL &= vbCrLf & " inner join GLEmp e on e.FObjID=p.FEmpID)"
        StrSQL &= vbCrLf & " inner join GLEmpGroup g on g.FEmpGroupID=e.FEmpGroup)"
        StrSQL &= vbCrLf & " inner join GLObj o on (o.FObjID=e.FObjID AND o.FClsID = e.FClsID)"
        StrSQL &= vbCrLf & " where p.FPeriod between " & Me.CurrentRowItem.BegPeriod & " and " & Me.CurrentRowItem.EndPeriod
        ' Employees in group 0 or below and items not flagged as payroll data or lacking FSNO are
        ' left out.
        StrSQL &= vbCrLf & " and e.FEmpGroup>0"
        StrSQL &= vbCrLf & " and i.FIsPayrollData <> 0"
        StrSQL &= vbCrLf & " and not i.FSNO Is Null"
        ' Rows sort by period, employee, name, group and HasTax, then by FSNO, so each employee's
        ' items come out in the order FSNO gives.
        StrSQL &= vbCrLf & " order by 1,2,3,4,5,i.FSNO"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function

    ''' <summary>
    ''' Asset categories are exported flat: every FAGroup row is a detail item at level 1 with an
    ''' empty parent.
    ''' </summary>
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "select FGroupID" & Me.AppendColName("FACode")
        StrSQL &= vbCrLf & ",FGroupName" & Me.AppendColName("FAName")
        StrSQL &= vbCrLf & ",''" & Me.AppendColName("FAParent")
        StrSQL &= vbCrLf & ",1" & Me.AppendColName("FALevel")
        StrSQL &= vbCrLf & ",1" & Me.AppendColName("FAIsDetail")
        StrSQL &= vbCrLf & " from FAGroup"
        StrSQL &= vbCrLf & " order by 1"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Exports one card per asset, joined to its FABal row of period 0.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "select b.FGroupID" & Me.AppendColName("FACate")
        StrSQL &= vbCrLf & ",c.FAssetID" & Me.AppendColName("FACardNO")
        StrSQL &= vbCrLf & ",c.FAssetID" & Me.AppendColName("FACode")
        StrSQL &= vbCrLf & ",c.FAssetName" & Me.AppendColName("FAName")
        StrSQL &= vbCrLf & ",c.FModel" & Me.AppendColName("FAModel")
        StrSQL &= vbCrLf & ",''" & Me.AppendColName("FAUnit")
        StrSQL &= vbCrLf & ",1" & Me.AppendColName("FAQty")
        StrSQL &= vbCrLf & ",c.FServiceDate" & Me.AppendColName("FADate")
        ' Choose is 1-based, so FDeprMethod 0 selects the first label and 4 the fifth. Values
        ' outside 0 to 4 give Null.
        StrSQL &= vbCrLf & ",Choose(b.FDeprMethod+1,'不计提折旧','平均年限法','工作量法','双倍余额递减法','年数总和法')" & Me.AppendColName("FADeprMethod")
        StrSQL &= vbCrLf & ",b.FLife" & Me.AppendColName("FAYear")
        StrSQL &= vbCrLf & ",b.FOrgVal" & Me.AppendColName("FAOrgValue")
        StrSQL &= vbCrLf & ",b.FAccumDepr" & Me.AppendColName("FASumDepr")
        ' The rate is salvage over original value, with 0 when the original value is 0 to avoid
        ' division by zero.
        StrSQL &= vbCrLf & ",iif(b.FOrgVal=0, 0, b.FSalvage/b.FOrgVal)" & Me.AppendColName("FARate")
        ' FLife fills both FAYear and FX_WUseMonths.
        StrSQL &= vbCrLf & ",b.FLife" & Me.AppendColName("FX_WUseMonths")
        StrSQL &= vbCrLf & ",b.FPeriods" & Me.AppendColName("FX_DeprMonths")
        StrSQL &= vbCrLf & ",0" & Me.AppendColName("FX_AssetValue")
        ' The devalue columns are only selected when the SupportMutiProject flag is set, so the
        ' column list differs between account sets.
        If Me.CurrentRowItem.ExpPara.Item(SupportMutiProject) Then
            StrSQL &= vbCrLf & ",b.FAccumDevalue" & Me.AppendColName("FX_AssetDecPreValueT")
        End If
        StrSQL &= vbCrLf & ",c.FAssetAcID" & Me.AppendColName("FX_AssetCheckAcct")
        StrSQL &= vbCrLf & ",c.FDeprAcID" & Me.AppendColName("FX_DeprSumCheckAcctv")
        If Me.CurrentRowItem.ExpPara.Item(SupportMutiProject) Then
            StrSQL &= vbCrLf & ",c.FDevalueAcID" & Me.AppendColName("FX_AMiuValueRead")
        End If

        StrSQL &= vbCrLf & " from FACard c"
        StrSQL &= vbCrLf & " left join FABal b on b.FAssetID=c.FAssetID"
        ' The period 0 filter on the left-joined FABal drops cards that have no period 0 row.
        StrSQL &= vbCrLf & " Where b.fPeriod =0"
        StrSQL &= vbCrLf & " order by 1,2"
        Return Me.CurrentTransfer.TranData(StrSQL)
    End Function
    ''' <summary>
    ''' Exports per-period depreciation from FABal over BegPeriod to EndPeriod, with date, group and
    ''' group number left empty.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim StrSQL As String = ""
        StrSQL = "select FPeriod" & Me.AppendColName("FAPeriod")
        StrSQL &= vbCrLf & ",''" & Me.AppendColName("FADate")
        StrSQL &= vbCrLf & ",FAssetID" & Me.AppendColName("FACardNo")
        StrSQL &= vbCrLf & ",FOrgVal" & Me.AppendColName("FABegOrgValue")
        ' The rate is the period's depreciation divided by original value, with 0 when the
        ' original value is 0. Depreciation of 50 on 1000 gives 0.05.
        StrSQL &= vbCrLf & ",iif(FOrgVal<>0, FDepr/FOrgVal,0)" & Me.AppendColName("FACurRate")
        StrSQL &= vbCrLf & ",FDepr" & Me.AppendColName("FACurDepr")
        StrSQL &= vbCrLf & ",''" & Me.AppendColName("FAGroup")
        StrSQL &= vbCrLf & ",''" & Me.AppendColName("FAGroupNum")
        StrSQL &= vbCrLf & " from FABal  "
        StrSQL &= vbCrLf & " Where "
        StrSQL &= vbCrLf & " FPeriod between " & Me.CurrentRowItem.BegPeriod & " and " & Me.CurrentRowItem.EndPeriod
        StrSQL &= vbCrLf & " order by 1,2"
        Return Me.CurrentTransfer.TranData(StrSQL)

    End Function
End Class
