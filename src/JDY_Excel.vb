' Collects ledger data from a set of Excel workbooks whose paths are joined by semicolons in
' ConnectParamter.DataBase. Each workbook's role comes from text in its file name, and each
' sheet's role from text in its table name. GetAccounts turns every balance workbook into one row
' item per account name and year, and gives that item empty lists under the ExpPara keys. For the
' current row item, CustomizeDataRow fills those lists in a fixed order: accounts, balances, the
' foreign-currency and quantity figures that patch those balances, voucher lines, their makers and
' reviewers, and fixed assets. Most readers find their columns by scanning the first rows for
' header text. The Transfer methods then write the lists, and the auxiliary items gathered in the
' shared dicHS map, as XML tables to temporary files and pass the paths to CurrentTransfer.
Imports Core
Imports Core.Common
Imports Core.DataProvider
Imports System.IO
Imports System.Data
Imports Extend
Imports Std
''' <summary>
''' Every Read method works on CurrentRowItem and expects the ExpPara lists that GetAccounts created
''' for it. dicHS belongs to the instance and nothing in this class clears it, so auxiliary items
''' build up across all row items processed by one instance.
''' </summary>
Public Class JDY_Excel
    Inherits LibFinCollect

    ''' <summary>
    ''' 获取源数据的初始化参数
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Initial()
        ' GetAccounts passes this type to CreateProvider, so every workbook in the list is opened
        ' through the same Excel provider.
        Me.CurrentMainConfig.DataBaseType = DbCate.iExcel
        ' Workbooks are opened without credentials, so both fields are cleared.
        Me.CurrentMainConfig.ConnectParamter.User = ""
        Me.CurrentMainConfig.ConnectParamter.Password = ""
        ' Registers a single search filter for *.xls files. Every reader below splits
        ' ConnectParamter.DataBase on ';' and treats each piece as one workbook path.
        Me.CurrentMainConfig.ConnectParamter.SearchFilters.Add(New SearchFilter("数据文件", "*.xls", True))
    End Sub

    ''' <summary>
    ''' Always returns False without touching any file.
    ''' </summary>
    Protected Overrides Function AutoGet() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Returns a new empty list each time, so this source produces no search parameters.
    ''' </summary>
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Return New List(Of Std.SearchParameter)
    End Function

    ''' <summary>
    ''' 获取金蝶账套信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetAccounts() As System.Collections.Generic.List(Of Std.FinRowItem)
        ' Each path is judged by its file name. A name containing 科目列表_ supplies the
        ' accounting-system name for kjzd. A name shaped like 科目余额表_<account
        ' name>_<year>年第<period>期, without 外币, yields one row item per account name and year,
        ' provided the workbook has a sheet whose name contains 科目余额表.
        Dim _DtAcctList As DataTable
        Dim _R As List(Of Std.FinRowItem) = New List(Of Std.FinRowItem)
        Dim nYear As Integer, nMonth As Integer
        Dim sAcctName As String
        Dim sKJZZ As String = ""
        ' Holds account name joined with year for every row item already built; later files for
        ' the same pair are dropped by this list.
        Dim checkdate As List(Of String) = New List(Of String)
        Dim fin As FinRowItem
        ''初始化数据库连接
        Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType,
                                                                Me.CurrentMainConfig.ConnectParamter.DataBase, ";Extended Properties='Excel 8.0;HDR=NO;IMEX=1'")
        ' The provider was just built with HDR=NO;IMEX=1. HDR=NO makes header rows arrive as
        ' ordinary data rows, which is why the readers search the data for header text and skip
        ' repeated header rows themselves. IMEX=1 makes the driver read mixed-type columns as
        ' text. Below, the provider is re-pointed at one workbook at a time.
        Dim _argList() As String = Strings.Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To _argList.Length - 1 Step 1
            Dim fileName As String = FileOperator.GetFileNameWOExt(_argList(i))
            If fileName.Contains("科目列表_") Then
                ' The system name is the second underscore-separated part of the file name, so
                ' 科目列表_X_Y gives X.
                sKJZZ = fileName.Split("_")(1)
                ' getKMLB is called with code "0" only to check the system name. An unrecognised
                ' name throws here, before any further row item is built.
                getKMLB(sKJZZ, "0")
                ' Row items built from balance files earlier in the list were given an empty kjzd,
                ' and they take this system name now. Items that already have one keep it.
                For Each f As FinRowItem In _R
                    If CStr(f.ExpPara("kjzd")) = "" Then f.ExpPara("kjzd") = sKJZZ
                Next
            End If
            ' Only balance files get past this test. Names with 外币 belong to ReadForeigncurrency,
            ' and the rest must contain 科目余额表_, 年 and 期 and split on underscores into exactly
            ' three non-empty parts. A 科目列表 file also stops here, because its name lacks 科目余额表_.
            If fileName.Contains("外币") Or Not fileName.Contains("科目余额表_") Or Not fileName.Contains("_") Or Not fileName.Contains("年") Or Not fileName.Contains("期") Or fileName.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries).Length <> 3 Then
                Continue For
            End If
            ' MainConn is re-pointed at this one workbook so the table list covers only its
            ' sheets. After the loop the field is left pointing at the last workbook opened here.
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(
                                CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, _argList(i))
            _DtAcctList = SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")
            ' A workbook without tables is skipped rather than treated as an error.
            If CheckEmpty(_DtAcctList) Then Continue For
            For k As Integer = 0 To _DtAcctList.Rows.Count - 1 Step 1
                Dim tablename As String = CStr(_DtAcctList.Rows(k).Item("TABLE_NAME"))
                ' Like with * on both sides is a substring test, so any sheet whose name contains
                ' 科目余额表 qualifies.
                If Not tablename Like "*科目余额表*" Then
                    Continue For
                End If
                sAcctName = ""
                nYear = 0
                nMonth = 0
                ' The account name is the middle part of the file name, trimmed. It becomes both
                ' Name and CompanyName, and ReadFA later requires the fixed-asset sheet's 编制单位
                ' text to equal it.
                sAcctName = fileName.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries)(1).Trim

                Try
                    ' The third part, for example <year>年第3期, is split on both 年第 and 期 with empty
                    ' pieces removed. That leaves two pieces: the year text and 3.
                    Dim yearPeriod() As String = fileName.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries)(2).Split(New String() {"年第", "期"}, System.StringSplitOptions.RemoveEmptyEntries)
                    nYear = CInt(FormatValue(yearPeriod(0), Enums.iDataFormat.iInteger))
                    nMonth = CInt(FormatValue(yearPeriod(1), Enums.iDataFormat.iInteger))

                Catch
                    ' Any failure while splitting or converting aborts the whole search with a
                    ' format error instead of skipping the file. An example is a third part
                    ' without 年第, which leaves fewer than two pieces.
                    Throw New Exception("读取账套信息失败，未能识别到科目余额表或科目余额表文件名称格式有误！")
                End Try

                ' A year or period that comes out as zero drops this sheet without an error.
                If nYear = 0 Then Continue For
                If nMonth = 0 Then Continue For
                ' Only the first file in path order for a given account and year becomes a row
                ' item, so its period alone sets startP. A second balance sheet inside the same
                ' workbook yields the same key and is dropped here too.
                If checkdate.Contains(sAcctName & nYear) Then Continue For
                checkdate.Add(sAcctName & nYear)
                fin = New Std.FinRowItem
                fin.Code = ""
                fin.Name = sAcctName
                fin.CompanyName = sAcctName
                ' These lists are the containers that the Read methods fill and the Transfer
                ' methods read. ForeigncurrencyList and QtyBalList stay empty, because foreign and
                ' quantity figures are written into the Balance entries instead.
                fin.ExpPara.Add(VchList, New List(Of Vch))
                fin.ExpPara.Add(BalList, New List(Of Balance))
                fin.ExpPara.Add(FAList, New List(Of FA))
                fin.ExpPara.Add(TotalAccountCode, New List(Of String))
                fin.ExpPara.Add(AccountList, New List(Of Account))
                fin.ExpPara.Add(ForeigncurrencyList, New List(Of Foreigncurrency))
                fin.ExpPara.Add(QtyBalList, New List(Of QtyBal))
                ' kjzd is the accounting system from the 科目列表 file seen before this point in the
                ' path list, or, if there was none, from the next one after it.
                fin.ExpPara.Add("kjzd", sKJZZ)
                ' GetPeriods lists periods from startP to 12, and ReadBal reads only this file, for
                ' this row item.
                fin.ExpPara.Add("startP", nMonth)
                ' kmyeb holds the full path, not just the name, because ReadBal compares it with
                ' each raw entry of the path list.
                fin.ExpPara.Add("kmyeb", _argList(i))
                ' Both flags start False. ReadAccount switches them on when the account sheet has
                ' a 数量 or 外币 column, and CustomizeDataRow reads them to decide whether ReadQtyBal
                ' and ReadForeigncurrency run.
                fin.ExpPara.Add("sfslhs", False)
                fin.ExpPara.Add("sfwbhs", False)
                ' The listed item carries YearEnd 1; CustomizeDataRow sets the row it processes
                ' back to 0.
                fin.YearEnd = 1
                fin.Year = nYear

                _R.Add(fin)
            Next
        Next
        ' Raised when no path passed every file-name and sheet test above.
        If _R.Count = 0 Then Throw New Exception("读取账套信息失败，选择文件中未发现余额表或格式有误！")

        Return _R
    End Function
    ''' <summary>
    ''' 获取金蝶账套名称
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overrides Function GetCompanyName() As String
        ''是否需要选择公司？
        '需要：返回Nothing或者"";
        '不需要： 返回实际公司名称
        Return ""
    End Function

    ''' <summary>
    ''' 获取金蝶会计年度信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>返回列表，可以部分属性未空，但参数不能为null</remarks>
    Protected Overrides Function GetYears() As System.Collections.Generic.List(Of Integer)
        '是否需要选择会计年度？
        '需要：返回年度列表；
        Dim _R As List(Of Integer) = New List(Of Integer)
        '添加所需要的年份，如果整个表采集的时候不需要年份，则只返回当前行年份
        _R.Add(CurrentRowItem.Year)
        ' Holds a single year, the one parsed from the current row item's balance file name, so
        ' each row item is collected for exactly one year.
        Return _R
    End Function


    ''' <summary>
    ''' 获取金蝶会计期间信息
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>返回列表，可以部分属性未空，但参数不能为null</remarks>
    Protected Overrides Function GetPeriods() As System.Collections.Generic.List(Of Integer)
        '是否需要选择期间范围？
        '需要：返回期间列表；
        Dim _R As List(Of Integer) = New List(Of Integer)
        '添加所需要的月份，如果整个表采集的时候不需要月份，则不需要重载并返回列表
        Dim startP As Integer = CInt(CurrentRowItem.ExpPara("startP"))
        ' A startP of 0 falls back to a full year of periods 1 to 12. With startP 4, for example,
        ' the list is 4 through 12, nine periods.
        If startP = 0 Then startP = 1
        For i As Integer = startP To 12 Step 1
            _R.Add(i)
        Next
        Return _R
    End Function

    ''' <summary>
    ''' 用于处理单行数据
    ''' </summary>
    ''' <param name="r"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub CustomizeDataRow(ByRef r As FinRowItem)
        ' The base handling runs before this method sets the row's account dates.
        MyBase.CustomizeDataRow(r)
        '初始化账户信息，比如设置当前年当前月，使用年，使用月
        r.YearEnd = 0
        r.AcctInfo_CurrentMonth = 1
        r.AcctInfo_CurrentYear = r.Year
        r.AcctInfo_UseMonth = 1
        r.AcctInfo_UseYear = r.Year
        ' The order of these calls matters. ReadAccount fills the account list and the dicHS type
        ' keys and sets the sfwbhs and sfslhs flags; AddBalRow, the flag tests below, AddVchRow
        ' and UpdateVchRow all depend on those. The foreign and quantity readers only patch
        ' Balance entries that ReadBal has already added. UpdateVch only stamps makers and
        ' reviewers onto voucher lines that ReadVch created.
        ReadAccount()
        ReadBal()
        If CBool(CurrentRowItem.ExpPara("sfwbhs")) = True Then
            ReadForeigncurrency()
        End If
        ReadVch()
        UpdateVch()
        If CBool(CurrentRowItem.ExpPara("sfslhs")) = True Then
            ReadQtyBal()
        End If
        ReadFA()

        ' This check runs only after every reader has finished. A missing account sheet is
        ' reported here, unless AddBalRow has already thrown on a balance code that carries
        ' auxiliary segments.
        If CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Count = 0 Then
            Throw New Exception("选择文件中未发现科目表或格式有误！")
        End If
    End Sub
    ''' <summary>
    ''' 获取金蝶账套科目余额表
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ReadBal()
        ' Reads only the workbook recorded in kmyeb and adds one Balance per data row. Only the
        ' first sheet whose name contains 科目余额表 is ever used: the method returns after reading it,
        ' or as soon as one of its required headers is missing.
        Dim _DtAcctDetail As DataTable
        Dim _DtCode As DataTable
        Dim sCode As String
        Dim dictionaryTitleIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim _argList() As String = Strings.Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To _argList.Length - 1 Step 1
            Dim fileName As String = FileOperator.GetFileNameWOExt(_argList(i))
            ' Every other path is skipped, so each row item reads only its own balance file even
            ' when the list holds several.
            If _argList(i) <> CStr(CurrentRowItem.ExpPara("kmyeb")) Then Continue For
            ' This test is looser than the one in GetAccounts, accepting three or more parts, so a
            ' file that passed there also passes here.
            If fileName.Contains("外币") Or Not fileName.Contains("科目余额表") Or Not fileName.Contains("_") Or Not fileName.Contains("年") Or Not fileName.Contains("期") Or fileName.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries).Length < 3 Then
                Continue For

            End If
            ' ReadForeigncurrency and ReadQtyBal also re-point MainConn, so none of them relies on
            ' where it pointed before.
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(
                            CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, _argList(i))
            _DtCode = SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")
            If CheckEmpty(_DtCode) Then Continue For
            For k As Integer = 0 To _DtCode.Rows.Count - 1 Step 1
                Dim tablename As String = CStr(_DtCode.Rows(k).Item("TABLE_NAME"))
                If Not tablename Like "*科目余额表*" Then
                    Continue For
                End If
                ' The sheet name is wrapped in brackets because Excel table names can hold
                ' characters such as $ that are not valid in a bare identifier.
                Me.CurrentMainConfig.MainConn.CommandText = "select  * from [" & tablename & "]"
                _DtAcctDetail = Me.CurrentMainConfig.MainConn.GetDataTable
                ' Column positions start at -1 and are filled from header text, so the sheet's
                ' column order does not matter. Only the left column of each debit/credit pair is
                ' located.
                dictionaryTitleIndex = New Dictionary(Of String, Integer)
                dictionaryTitleIndex.Add("AcctCode", -1)
                dictionaryTitleIndex.Add("AcctName", -1)
                dictionaryTitleIndex.Add("qc", -1)
                dictionaryTitleIndex.Add("bqfs", -1)
                dictionaryTitleIndex.Add("bnfs", -1)
                ' Headers are searched only in rows 0 to 10. The scan stops at the row after the
                ' one where 本年累计发生额 is found, so the other headers must sit on that row or above
                ' it.
                For r As Integer = 0 To _DtAcctDetail.Rows.Count - 1 Step 1
                    If r > 10 Then
                        Exit For
                    End If
                    If dictionaryTitleIndex("bnfs") <> -1 Then
                        Exit For
                    End If
                    For sC = 0 To _DtAcctDetail.Columns.Count - 1
                        ' Cells are compared after trimming, so header text padded with spaces
                        ' still matches.
                        sCode = FormatValue(_DtAcctDetail.Rows(r).Item(sC), Enums.iDataFormat.iString).ToString().Trim()
                        ' For each header the first matching column is kept; the -1 test stops a
                        ' later repeat of the same text from moving it.
                        If sCode = "科目编码" AndAlso dictionaryTitleIndex("AcctCode") = -1 Then
                            dictionaryTitleIndex("AcctCode") = sC
                        End If
                        If sCode = "科目名称" AndAlso dictionaryTitleIndex("AcctName") = -1 Then
                            dictionaryTitleIndex("AcctName") = sC
                        End If
                        If sCode = "期初余额" AndAlso dictionaryTitleIndex("qc") = -1 Then
                            dictionaryTitleIndex("qc") = sC
                        End If
                        If sCode = "本期发生额" AndAlso dictionaryTitleIndex("bqfs") = -1 Then
                            dictionaryTitleIndex("bqfs") = sC
                        End If
                        If sCode = "本年累计发生额" AndAlso dictionaryTitleIndex("bnfs") = -1 Then
                            dictionaryTitleIndex("bnfs") = sC
                        End If

                    Next
                Next

                ' Any missing header ends the method with no balances at all. It returns instead
                ' of trying another sheet.
                If dictionaryTitleIndex("AcctCode") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("AcctName") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("qc") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("bqfs") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("bnfs") = -1 Then
                    Return
                End If
                ' Row 0 is skipped. AddBalRow itself drops blank rows and rows whose code cell
                ' reads 科目编码, so the header row is not added wherever it sits.
                For r = 1 To _DtAcctDetail.Rows.Count - 1 Step 1
                    AddBalRow(dictionaryTitleIndex, _DtAcctDetail.Rows(r))
                Next
                ' Only the first matching sheet is read.
                Return

            Next


        Next
    End Sub
    ''' <summary>
    ''' Turns one balance row into a Balance and appends it to BalList. A code such as 1122_C01_D02
    ''' with the name 应收账款_客户A_部门B is split on underscores. The first part is the account, and each
    ''' further part k is the item code for the account's k-th auxiliary type in listcode, paired
    ''' with the name part at the same position. Each pair is also recorded in dicHS.
    ''' </summary>
    Private Sub AddBalRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As Global.System.Data.DataRow)
        Dim iTitleRow As Integer
        Dim bal As Balance = New Balance
        ' Rows with an empty code cell or an empty name cell are ignored.
        If FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString) = "" OrElse FormatValue(dr(dictIndex("AcctName")), Enums.iDataFormat.iString) = "" Then
            Return
        End If
        ' A row that repeats the 科目编码 header is dropped.
        If FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString) <> "科目编码" Then
            iTitleRow = 0
        Else
            iTitleRow = 1
        End If
        If iTitleRow Then Return
        bal.AcctCode = CStr(FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString))
        bal.AcctName = CStr(FormatValue(dr(dictIndex("AcctName")), Enums.iDataFormat.iString))
        ' kmmc keeps the whole trimmed name text, underscores included. The foreign and quantity
        ' readers match their rows on it after AcctName has been cut down to its first part.
        bal.kmmc = FormatValue(dr(dictIndex("AcctName")), Enums.iDataFormat.iString).ToString().Trim
        If bal.AcctCode.Contains("_") Then
            Dim f() As String = bal.AcctName.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries)
            Dim c() As String = bal.AcctCode.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries)
            ' The account is looked up by the text before the first underscore.
            Dim OutAccount As Account = GetOutAccount(bal.AcctCode.Substring(0, bal.AcctCode.IndexOf("_")))
            ' GetOutAccount returns an empty Account when the code is unknown, and its Nothing
            ' fzhs compares equal to "" in Visual Basic. An unknown account therefore ends in this
            ' error, just like an account with no auxiliary types.
            If OutAccount.fzhs = "" Then
                Throw New Exception("采集失败，科目余额表中" & bal.AcctCode.Substring(0, bal.AcctCode.IndexOf("_")) & " 有核算，但是科目表中没有！")

            End If
            ' Each block k needs at least k+1 code parts and uses listcode(k-1). dicHS is updated
            ' only for types that AddAccountRow registered, and a repeated item code keeps the
            ' latest name.
            If c.Length > 1 Then
                bal.ProjTypeCode1 = OutAccount.listcode(0)
                bal.ProjCode1 = c(1)
                bal.ProjName1 = f(1)
                If dicHS.ContainsKey(OutAccount.listcode(0)) Then
                    If dicHS(OutAccount.listcode(0)).ContainsKey(c(1)) Then
                        dicHS(OutAccount.listcode(0))(c(1)) = f(1)
                    Else
                        dicHS(OutAccount.listcode(0)).Add(c(1), f(1))
                    End If
                End If


            End If
            If c.Length > 2 Then
                bal.ProjTypeCode2 = OutAccount.listcode(1)
                bal.ProjCode2 = c(2)
                bal.ProjName2 = f(2)
                If dicHS.ContainsKey(OutAccount.listcode(1)) Then
                    If dicHS(OutAccount.listcode(1)).ContainsKey(c(2)) Then
                        dicHS(OutAccount.listcode(1))(c(2)) = f(2)
                    Else
                        dicHS(OutAccount.listcode(1)).Add(c(2), f(2))
                    End If
                End If
            End If
            If c.Length > 3 Then
                bal.ProjTypeCode3 = OutAccount.listcode(2)
                bal.ProjCode3 = c(3)
                bal.ProjName3 = f(3)
                If dicHS.ContainsKey(OutAccount.listcode(2)) Then
                    If dicHS(OutAccount.listcode(2)).ContainsKey(c(3)) Then
                        dicHS(OutAccount.listcode(2))(c(3)) = f(3)
                    Else
                        dicHS(OutAccount.listcode(2)).Add(c(3), f(3))
                    End If
                End If
            End If
            If c.Length > 4 Then
                bal.ProjTypeCode4 = OutAccount.listcode(3)
                bal.ProjCode4 = c(4)
                bal.ProjName4 = f(4)
                If dicHS.ContainsKey(OutAccount.listcode(3)) Then
                    If dicHS(OutAccount.listcode(3)).ContainsKey(c(4)) Then
                        dicHS(OutAccount.listcode(3))(c(4)) = f(4)
                    Else
                        dicHS(OutAccount.listcode(3)).Add(c(4), f(4))
                    End If
                End If
            End If
            If c.Length > 5 Then
                bal.ProjTypeCode5 = OutAccount.listcode(4)
                bal.ProjCode5 = c(5)
                bal.ProjName5 = f(5)
                If dicHS.ContainsKey(OutAccount.listcode(4)) Then
                    If dicHS(OutAccount.listcode(4)).ContainsKey(c(5)) Then
                        dicHS(OutAccount.listcode(4))(c(5)) = f(5)
                    Else
                        dicHS(OutAccount.listcode(4)).Add(c(5), f(5))
                    End If
                End If
            End If
            If c.Length > 6 Then
                bal.ProjTypeCode6 = OutAccount.listcode(5)
                bal.ProjCode6 = c(6)
                bal.ProjName6 = f(6)
                If dicHS.ContainsKey(OutAccount.listcode(5)) Then
                    If dicHS(OutAccount.listcode(5)).ContainsKey(c(6)) Then
                        dicHS(OutAccount.listcode(5))(c(6)) = f(6)
                    Else
                        dicHS(OutAccount.listcode(5)).Add(c(6), f(6))
                    End If
                End If
            End If
            ' AcctCode and AcctName are reduced to the base account only after the segments are
            ' used. In the example, TransferBalance sees 1122, while ProjCode1 and ProjCode2 carry
            ' C01 and D02.
            bal.AcctCode = c(0)
            bal.AcctName = f(0)
        End If
        ' Each amount pair takes the debit figure from the located header column and the credit
        ' figure from the column immediately to its right.
        bal.B_D = CDbl(FormatValue(dr(dictIndex("qc")), Enums.iDataFormat.iCurrency))
        bal.B_C = CDbl(FormatValue(dr(dictIndex("qc") + 1), Enums.iDataFormat.iCurrency))
        bal.FX_BAL_LJJF = 0
        bal.FX_BAL_LJDF = 0
        bal.B_WB_C = 0
        bal.B_WB_D = 0
        bal.WB_C = 0
        bal.WB_D = 0
        bal.FX_BAL_WBLJJF = 0
        bal.FX_BAL_WBLJDF = 0
        bal.FX_BAL_SLLJDF = 0
        bal.FX_BAL_SLLJJF = 0
        bal.E_D = 0
        bal.E_C = 0
        bal.D = CDbl(FormatValue(dr(dictIndex("bqfs")), Enums.iDataFormat.iCurrency))
        bal.C = CDbl(FormatValue(dr(dictIndex("bqfs") + 1), Enums.iDataFormat.iCurrency))
        bal.Y_D = CDbl(FormatValue(dr(dictIndex("bnfs")), Enums.iDataFormat.iCurrency))
        bal.Y_C = CDbl(FormatValue(dr(dictIndex("bnfs") + 1), Enums.iDataFormat.iCurrency))
        ' Movement accumulated before this period is the year-to-date figure minus this period's.
        ' With Y_D 500 and D 120, for example, FX_BAL_LJJF is 380.
        bal.FX_BAL_LJJF = bal.Y_D - bal.D
        bal.FX_BAL_LJDF = bal.Y_C - bal.C
        bal.FX_Acct_SFSLHS = 0
        bal.B_Num = 0
        ' Flags are copied from the base account. For an unknown code the empty Account gives isth
        ' False and an sldw of Nothing, which compares equal to "" here, so both flags come out 0.
        Dim OutAccount_f As Account = GetOutAccount(bal.AcctCode)
        bal.FX_Acct_SFQMTH = IIf(OutAccount_f.isth, 1, 0)
        bal.FX_Acct_SFSLHS = IIf(OutAccount_f.sldw <> "", 1, 0)
        bal.FX_Acct_SLHSDW = OutAccount_f.sldw
        bal.FX_Acct_WBBZ = OutAccount_f.wb
        ' TotalAccountCode collects each base account code once, in the order first seen.
        If Not CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Contains(bal.AcctCode) Then
            CType(CurrentRowItem.ExpPara(TotalAccountCode), List(Of String)).Add(bal.AcctCode)
        End If
        CType(CurrentRowItem.ExpPara(BalList), List(Of Balance)).Add(bal)
    End Sub

    ''' <summary>
    ''' 获取金蝶账套科目表
    ''' </summary>
    ''' <remarks></remarks>科目AcctList（CurrentDataRowItem）
    Private Sub ReadAccount()
        ' Reads the account list from the first workbook whose full path contains 科目列表_ and whose
        ' sheet name contains 科目列表, adding one Account per row. It uses a local provider, so
        ' MainConn is left as it was. It moves on to the next sheet or file when a sheet is too
        ' short or lacks a required header.
        Dim dictionaryTitleIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim _Dp As DataProvider
        Dim _DtAcctList As DataTable
        Dim _R As DataTable
        Dim sCode As String
        ''遍历所有表格
        Dim _argList() As String = Strings.Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To _argList.Length - 1 Step 1
            ' The test is made against the whole path, not only the file name.
            If Not _argList(i).Contains("科目列表_") Then
                Continue For
            End If
            _Dp = ConnectService.Instance.CreateProviderFrom(
                          Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, _argList(i))
            _DtAcctList = SQLOperator.GetTables(_Dp, "")
            If CheckEmpty(_DtAcctList) Then Continue For
            For k As Integer = 0 To _DtAcctList.Rows.Count - 1 Step 1
                Dim tablename As String = CStr(_DtAcctList.Rows(k).Item("TABLE_NAME"))
                If Not tablename Like "*科目列表*" Then
                    Continue For
                End If
                _Dp.CommandText = "select * from [" & tablename & "]"
                _R = _Dp.GetDataTable
                ' Sheets with fewer than four rows are passed over.
                If Not CheckEmpty(_R) AndAlso _R.Rows.Count >= 4 Then

                Else
                    Continue For
                End If
                ' The map is re-created for each sheet, so header positions never carry over from
                ' one sheet to the next. AcctCode, AcctName and AcctDC are required; the other
                ' four columns are optional and stay -1 when absent.
                dictionaryTitleIndex = New Dictionary(Of String, Integer)
                dictionaryTitleIndex.Add("AcctCode", -1)
                dictionaryTitleIndex.Add("AcctName", -1)
                dictionaryTitleIndex.Add("AcctDC", -1)
                dictionaryTitleIndex.Add("FZHS", -1)
                dictionaryTitleIndex.Add("WB", -1)
                dictionaryTitleIndex.Add("SLDW", -1)
                dictionaryTitleIndex.Add("isth", -1)
                ' The header scan covers rows 0 to 10 and ends at the row after the one holding
                ' 余额方向, so the other headers must sit on or above that row.
                For r As Integer = 0 To _R.Rows.Count - 1 Step 1
                    If r > 10 Then
                        Exit For
                    End If
                    If dictionaryTitleIndex("AcctDC") <> -1 Then
                        Exit For
                    End If
                    For c = 0 To _R.Columns.Count - 1
                        sCode = FormatValue(_R.Rows(r).Item(c), Enums.iDataFormat.iString).ToString().Trim()
                        If sCode = "编码" AndAlso dictionaryTitleIndex("AcctCode") = -1 Then
                            dictionaryTitleIndex("AcctCode") = c
                        End If
                        If sCode = "名称" AndAlso dictionaryTitleIndex("AcctName") = -1 Then
                            dictionaryTitleIndex("AcctName") = c
                        End If
                        If sCode = "余额方向" AndAlso dictionaryTitleIndex("AcctDC") = -1 Then
                            dictionaryTitleIndex("AcctDC") = c
                        End If
                        If sCode = "辅助核算" AndAlso dictionaryTitleIndex("FZHS") = -1 Then
                            dictionaryTitleIndex("FZHS") = c
                        End If
                        If sCode = "外币" AndAlso dictionaryTitleIndex("WB") = -1 Then
                            dictionaryTitleIndex("WB") = c
                        End If
                        If sCode = "数量" AndAlso dictionaryTitleIndex("SLDW") = -1 Then
                            dictionaryTitleIndex("SLDW") = c
                        End If
                        If sCode = "是否调汇" AndAlso dictionaryTitleIndex("isth") = -1 Then
                            dictionaryTitleIndex("isth") = c
                        End If
                    Next
                Next

                If dictionaryTitleIndex("AcctCode") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("AcctName") = -1 Then
                    Continue For
                End If

                If dictionaryTitleIndex("AcctDC") = -1 Then
                    Continue For
                End If
                ' The mere presence of a 外币 or 数量 column turns on foreign or quantity collection
                ' for the whole row item, whatever the column contains.
                If dictionaryTitleIndex("WB") <> -1 Then
                    CurrentRowItem.ExpPara("sfwbhs") = True
                End If
                If dictionaryTitleIndex("SLDW") <> -1 Then
                    CurrentRowItem.ExpPara("sfslhs") = True
                End If

                ' All rows from 0 are passed on, and AddAccountRow drops the header row itself.
                For r As Integer = 0 To _R.Rows.Count - 1
                    AddAccountRow(dictionaryTitleIndex, _R.Rows(r))
                Next
                ' The first sheet that passes the header checks is the only one read. The method
                ' returns without looking at further sheets or files.
                Return
            Next
        Next

    End Sub
    ''' <summary>
    ''' Adds one Account from an account-list row and registers the account's auxiliary types as
    ''' keys in dicHS.
    ''' </summary>
    Private Sub AddAccountRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As Global.System.Data.DataRow)
        Dim iTitleRow As Integer

        Dim acct As Account = New Account
        ' Rows lacking a code or a name are ignored.
        If FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString) = "" OrElse FormatValue(dr(dictIndex("AcctName")), Enums.iDataFormat.iString) = "" Then
            Return
        End If
        ' Any code cell containing 编码 counts as a header row and is dropped. This is a looser test
        ' than the exact match used by the balance readers.
        If FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString).ToString().IndexOf("编码") > -1 Then

            iTitleRow = 1
        Else
            iTitleRow = 0
        End If
        If iTitleRow Then Return
        acct.AcctCode = CStr(FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString))
        acct.AcctName = CStr(FormatValue(dr(dictIndex("AcctName")), Enums.iDataFormat.iString))
        acct.AcctDC = CStr(FormatValue(dr(dictIndex("AcctDC")), Enums.iDataFormat.iString))
        acct.wb = ""
        acct.fzhs = ""
        acct.sldw = ""
        acct.isth = False
        ' Optional columns are read only when their index is above 0; that test also excludes -1,
        ' which marks a missing header.
        If dictIndex("FZHS") > 0 Then
            acct.fzhs = CStr(FormatValue(dr(dictIndex("FZHS")), Enums.iDataFormat.iString))
        End If
        If dictIndex("SLDW") > 0 Then
            acct.sldw = CStr(FormatValue(dr(dictIndex("SLDW")), Enums.iDataFormat.iString))
        End If
        If dictIndex("isth") > 0 Then
            ' isth is True only when the trimmed cell text is exactly 是.
            acct.isth = IIf(FormatValue(dr(dictIndex("isth")).ToString().Trim(), Enums.iDataFormat.iString) = "是", True, False)
        End If
        If dictIndex("WB") > 0 Then
            acct.wb = CStr(FormatValue(dr(dictIndex("WB")), Enums.iDataFormat.iString))
        End If


        ' listcode is created here for every account added from the list, so only the empty
        ' Account from GetOutAccount carries a Nothing listcode.
        acct.listcode = New List(Of String)
        If acct.fzhs <> "" Then
            ' The auxiliary text is split on /, so 客户/部门 gives listcode 客户 then 部门. The order
            ' matters: position 0 pairs with the first underscore segment after the base code in
            ' balance and voucher-list codes, and with ProjCode1 in AddVchRow.
            Dim aList() As String = Strings.Split(acct.fzhs, "/")
            For i = 0 To aList.Length - 1
                acct.listcode.Add(aList(i))
                ' Each type gets an empty item map once. Only types registered here receive items
                ' later in AddBalRow and UpdateVchRow.
                If Not dicHS.ContainsKey(aList(i)) Then
                    dicHS.Add(aList(i), New Dictionary(Of String, String))
                End If

            Next
        End If
        CType(CurrentRowItem.ExpPara(AccountList), List(Of Account)).Add(acct)
    End Sub
    ''' <summary>
    ''' Patches foreign-currency amounts into the Balance entries that ReadBal created. It reads
    ''' every workbook whose name contains 外币科目余额表, and every sheet in it whose name contains 科目余额表.
    ''' Unlike ReadBal, it does not stop after the first sheet and is not tied to the current row
    ''' item's file, so every such workbook in the list is applied.
    ''' </summary>
    Private Sub ReadForeigncurrency()
        Dim dictionaryTitleIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim _DtAcctDetail As DataTable
        Dim _DtCode As DataTable
        Dim sCode As String
        Dim _argList() As String = Strings.Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To _argList.Length - 1 Step 1
            Dim fileName As String = FileOperator.GetFileNameWOExt(_argList(i))
            If Not fileName.Contains("外币科目余额表") Then
                Continue For
            End If
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(
                           CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, _argList(i))
            _DtCode = SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")
            If CheckEmpty(_DtCode) Then Continue For
            For k As Integer = 0 To _DtCode.Rows.Count - 1 Step 1
                Dim tablename As String = CStr(_DtCode.Rows(k).Item("TABLE_NAME"))
                If Not tablename Like "*科目余额表*" Then
                    Continue For
                End If
                Me.CurrentMainConfig.MainConn.CommandText = "select  * from [" & tablename & "]"
                _DtAcctDetail = Me.CurrentMainConfig.MainConn.GetDataTable
                dictionaryTitleIndex = New Dictionary(Of String, Integer)
                dictionaryTitleIndex.Add("AcctCode", -1)
                dictionaryTitleIndex.Add("AcctName", -1)
                dictionaryTitleIndex.Add("qc", -1)
                dictionaryTitleIndex.Add("bqfs", -1)
                dictionaryTitleIndex.Add("bnfs", -1)
                ' Uses the same header scan as ReadBal: rows 0 to 10, ending after the row that
                ' holds 本年累计发生额.
                For r As Integer = 0 To _DtAcctDetail.Rows.Count - 1 Step 1
                    If r > 10 Then
                        Exit For
                    End If
                    If dictionaryTitleIndex("bnfs") <> -1 Then
                        Exit For
                    End If
                    For sC = 0 To _DtAcctDetail.Columns.Count - 1
                        sCode = FormatValue(_DtAcctDetail.Rows(r).Item(sC), Enums.iDataFormat.iString).ToString().Trim()
                        If sCode = "科目编码" AndAlso dictionaryTitleIndex("AcctCode") = -1 Then
                            dictionaryTitleIndex("AcctCode") = sC
                        End If
                        If sCode = "科目名称" AndAlso dictionaryTitleIndex("AcctName") = -1 Then
                            dictionaryTitleIndex("AcctName") = sC
                        End If
                        If sCode = "期初余额" AndAlso dictionaryTitleIndex("qc") = -1 Then
                            dictionaryTitleIndex("qc") = sC
                        End If
                        If sCode = "本期发生额" AndAlso dictionaryTitleIndex("bqfs") = -1 Then
                            dictionaryTitleIndex("bqfs") = sC
                        End If
                        If sCode = "本年累计发生额" AndAlso dictionaryTitleIndex("bnfs") = -1 Then
                            dictionaryTitleIndex("bnfs") = sC
                        End If

                    Next
                Next

                ' A missing header ends the whole method, so later sheets and files are not read
                ' either.
                If dictionaryTitleIndex("AcctCode") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("AcctName") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("qc") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("bqfs") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("bnfs") = -1 Then
                    Return
                End If
                ' Rows from 1 onward are passed on; the row method drops blank rows and repeated
                ' header rows.
                For r = 1 To _DtAcctDetail.Rows.Count - 1 Step 1
                    AddReadForeigncurrencyRow(dictionaryTitleIndex, _DtAcctDetail.Rows(r))
                Next
            Next

        Next
    End Sub
    ''' <summary>
    ''' Finds the Balance whose base code and full name text match this row, then overwrites that
    ''' entry's foreign-currency fields.
    ''' </summary>
    Private Sub AddReadForeigncurrencyRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As Global.System.Data.DataRow)
        Dim iTitleRow As Integer
        Dim balance_wb As Balance = New Balance
        Dim r As Integer
        If FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString) = "" OrElse FormatValue(dr(dictIndex("AcctName")), Enums.iDataFormat.iString) = "" Then
            Return
        End If
        If FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString) <> "科目编码" Then
            iTitleRow = 0
        Else
            iTitleRow = 1
        End If
        If iTitleRow Then Return
        ' The base account is the text before the first underscore in the code cell.
        Dim OutAccount As Account = GetOutAccount(CStr(FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString)).Split("_")(0))

        Dim balListTemp As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        ' A new Account has a Nothing AcctCode, which Visual Basic's = treats as equal to "", so
        ' codes missing from the account list stop here.
        If OutAccount.AcctCode = "" Then
            Return
        End If
        For r = 0 To balListTemp.Count - 1 Step 1
            ' Only accounts whose 外币 column is filled and is not "RMB" take foreign amounts. The
            ' match needs both the base code, as AddBalRow keeps it, and the full name text, which
            ' AddBalRow keeps in kmmc.
            If balListTemp(r).AcctCode = OutAccount.AcctCode And balListTemp(r).kmmc = FormatValue(dr(dictIndex("AcctName")), Enums.iDataFormat.iString) And OutAccount.wb.Trim <> "RMB" And OutAccount.wb <> "" Then
                balance_wb = balListTemp(r)
                Exit For
            End If
        Next
        ' balance_wb stays a fresh Balance when nothing matched, and its Nothing AcctCode then
        ' blocks the update. After a match, r still holds the matched index, because Exit For
        ' leaves it there.
        If Not balance_wb.AcctCode = "" Then
            ' Foreign figures take the debit side from the located header column and the credit
            ' side from two columns to its right, unlike the one-column offset in AddBalRow.
            balance_wb.B_WB_D = CDbl(FormatValue(dr(dictIndex("qc")), Enums.iDataFormat.iCurrency))
            balance_wb.B_WB_C = CDbl(FormatValue(dr(dictIndex("qc") + 2), Enums.iDataFormat.iCurrency))
            balance_wb.WB_D = CDbl(FormatValue(dr(dictIndex("bqfs")), Enums.iDataFormat.iCurrency))
            balance_wb.WB_C = CDbl(FormatValue(dr(dictIndex("bqfs") + 2), Enums.iDataFormat.iCurrency))
            ' As in AddBalRow, accumulated foreign movement before the period is year-to-date
            ' minus this period; 900 minus 300, for example, gives 600.
            balance_wb.FX_BAL_WBLJJF = CDbl(FormatValue(dr(dictIndex("bnfs")), Enums.iDataFormat.iCurrency) - balance_wb.WB_D)
            balance_wb.FX_BAL_WBLJDF = CDbl(FormatValue(dr(dictIndex("bnfs") + 2), Enums.iDataFormat.iCurrency) - balance_wb.WB_C)
            ' Balance is a structure, so the list holds copies. The modified copy must be stored
            ' back at index r, or the change would be lost.
            balListTemp(r) = balance_wb
            CurrentRowItem.ExpPara(BalList) = balListTemp
        End If

    End Sub
    ''' <summary>
    ''' Patches quantity figures into existing Balance entries. It reads every workbook whose name
    ''' contains 数量金额总账, and every sheet in it whose name contains that text.
    ''' </summary>
    Private Sub ReadQtyBal()
        Dim _DtAcctDetail As DataTable
        Dim _DtCode As DataTable
        Dim sCode As String
        Dim dictionaryTitleIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim _argList() As String = Strings.Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To _argList.Length - 1 Step 1
            Dim fileName As String = FileOperator.GetFileNameWOExt(_argList(i))
            If Not fileName.Contains("数量金额总账") Then
                Continue For
            End If
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProviderFrom(
                            CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, _argList(i))
            _DtCode = SQLOperator.GetTables(Me.CurrentMainConfig.MainConn, "")
            If CheckEmpty(_DtCode) Then Continue For
            For k As Integer = 0 To _DtCode.Rows.Count - 1 Step 1

                Dim tablename As String = CStr(_DtCode.Rows(k).Item("TABLE_NAME"))
                If Not tablename Like "*数量金额总账*" Then

                    Continue For
                End If
                Me.CurrentMainConfig.MainConn.CommandText = "select  * from [" & tablename & "]"
                _DtAcctDetail = Me.CurrentMainConfig.MainConn.GetDataTable
                dictionaryTitleIndex = New Dictionary(Of String, Integer)
                dictionaryTitleIndex.Add("AcctCode", -1)
                dictionaryTitleIndex.Add("AcctName", -1)
                dictionaryTitleIndex.Add("qc", -1)
                dictionaryTitleIndex.Add("bnfs", -1)
                dictionaryTitleIndex.Add("bqfs", -1)
                dictionaryTitleIndex.Add("dw", -1)
                ' Header scan over rows 0 to 10, ending after the row that holds 本年累计借方. All six
                ' headers, 单位 included, are required.
                For r As Integer = 0 To _DtAcctDetail.Rows.Count - 1 Step 1

                    If r > 10 Then
                        Exit For
                    End If
                    If dictionaryTitleIndex("bnfs") <> -1 Then
                        Exit For
                    End If
                    For sC = 0 To _DtAcctDetail.Columns.Count - 1
                        sCode = FormatValue(_DtAcctDetail.Rows(r).Item(sC), Enums.iDataFormat.iString).ToString().Trim()
                        If sCode = "科目编码" AndAlso dictionaryTitleIndex("AcctCode") = -1 Then
                            dictionaryTitleIndex("AcctCode") = sC
                        End If
                        If sCode = "科目名称" AndAlso dictionaryTitleIndex("AcctName") = -1 Then
                            dictionaryTitleIndex("AcctName") = sC
                        End If
                        If sCode = "单位" AndAlso dictionaryTitleIndex("dw") = -1 Then
                            dictionaryTitleIndex("dw") = sC
                        End If
                        If sCode = "期初余额" AndAlso dictionaryTitleIndex("qc") = -1 Then
                            dictionaryTitleIndex("qc") = sC
                        End If
                        If sCode = "本期借方" AndAlso dictionaryTitleIndex("bqfs") = -1 Then
                            dictionaryTitleIndex("bqfs") = sC
                        End If
                        If sCode = "本年累计借方" AndAlso dictionaryTitleIndex("bnfs") = -1 Then
                            dictionaryTitleIndex("bnfs") = sC
                        End If

                    Next
                Next

                ' A missing header ends the method, so no remaining sheet or file is read.
                If dictionaryTitleIndex("AcctCode") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("AcctName") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("qc") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("dw") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("bqfs") = -1 Then
                    Return
                End If
                If dictionaryTitleIndex("bnfs") = -1 Then
                    Return
                End If
                For r = 1 To _DtAcctDetail.Rows.Count - 1 Step 1
                    AddReadQtyBalRow(dictionaryTitleIndex, _DtAcctDetail.Rows(r))
                Next
            Next

        Next
    End Sub
    ''' <summary>
    ''' Matches this row to a Balance by base code and full name text, then fills that entry's
    ''' opening quantity, accumulated quantities and unit.
    ''' </summary>
    Private Sub AddReadQtyBalRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As Global.System.Data.DataRow)
        Dim iTitleRow As Integer
        Dim balance_Qty As Balance = New Balance
        Dim r As Integer
        If FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString) = "" OrElse FormatValue(dr(dictIndex("AcctName")), Enums.iDataFormat.iString) = "" Then
            Return
        End If
        If FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString) <> "科目编码" Then
            iTitleRow = 0
        Else
            iTitleRow = 1
        End If
        If iTitleRow Then Return
        Dim OutAccount As Account = GetOutAccount(CStr(FormatValue(dr(dictIndex("AcctCode")), Enums.iDataFormat.iString)).Split("_")(0))

        Dim balListTemp As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        If OutAccount.AcctCode = "" Then
            Return
        End If
        For r = 0 To balListTemp.Count - 1 Step 1
            ' Rows are matched on the base code and the full name kept in kmmc; no currency
            ' condition applies here.
            If balListTemp(r).AcctCode = OutAccount.AcctCode And balListTemp(r).kmmc = FormatValue(dr(dictIndex("AcctName")), Enums.iDataFormat.iString) Then
                balance_Qty = balListTemp(r)
                Exit For
            End If
        Next
        If Not balance_Qty.AcctCode = "" Then
            ' The opening quantity is read one column to the right of 期初余额. It is multiplied by
            ' the account's sign and by the sign of the direction text in the 期初余额 column. For a 借
            ' account with a direction cell of 贷 and quantity 10, B_Num is 10 × 1 × −1 = −10. Any
            ' direction text other than 借, blank included, counts as −1.
            balance_Qty.B_Num = FormatValue(dr(dictIndex("qc") + 1), Enums.iDataFormat.iCurrency) * IIf(OutAccount.AcctDC = "借", 1, -1) * IIf((FormatValue(dr(dictIndex("qc")), Enums.iDataFormat.iString).ToString() = "借"), 1, -1)
            ' Accumulated debit quantity before the period is year-to-date minus this period, read
            ' at the located 本年累计借方 and 本期借方 columns. The credit pair sits two columns to the
            ' right of each.
            balance_Qty.FX_BAL_SLLJJF = FormatValue(dr(dictIndex("bnfs")), Enums.iDataFormat.iCurrency) - FormatValue(dr(dictIndex("bqfs")), Enums.iDataFormat.iCurrency)
            balance_Qty.FX_BAL_SLLJDF = FormatValue(dr(dictIndex("bnfs") + 2), Enums.iDataFormat.iCurrency) - FormatValue(dr(dictIndex("bqfs") + 2), Enums.iDataFormat.iCurrency)
            balance_Qty.FX_Acct_SLHSDW = CStr(FormatValue(dr(dictIndex("dw")), Enums.iDataFormat.iString))
            ' Stored back by index because Balance is a structure held by value in the list.
            balListTemp(r) = balance_Qty
            CurrentRowItem.ExpPara(BalList) = balListTemp
        End If
    End Sub


    ''' <summary>
    ''' Reads voucher lines from every workbook whose name starts with 凭证导入模板, and from every sheet
    ''' in it whose name contains that text. It appends one Vch per usable row. A sheet missing any
    ''' searched header is skipped, and the next sheet is tried.
    ''' </summary>
    Private Sub ReadVch()
        Dim dictionaryTitleIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim _DtAcctDetail As DataTable
        Dim _DtCode As DataTable
        Dim sCode As String
        Dim _Dp As DataProvider
        Dim _argList() As String = Strings.Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To _argList.Length - 1 Step 1
            Dim fileName As String = FileOperator.GetFileNameWOExt(_argList(i))
            If Not fileName Like "凭证导入模板*" Then
                Continue For
            End If
            _Dp = ConnectService.Instance.CreateProviderFrom(
                           Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, _argList(i))
            _DtCode = SQLOperator.GetTables(_Dp, "")
            If CheckEmpty(_DtCode) Then Continue For
            For k As Integer = 0 To _DtCode.Rows.Count - 1 Step 1
                Dim tablename As String = CStr(_DtCode.Rows(k).Item("TABLE_NAME"))
                If Not tablename Like "*凭证导入模板*" Then
                    Continue For
                End If
                _Dp.CommandText = "select * from [" & tablename & "]"
                _DtAcctDetail = _Dp.GetDataTable
                dictionaryTitleIndex = New Dictionary(Of String, Integer)
                dictionaryTitleIndex.Add("rq", -1)
                dictionaryTitleIndex.Add("pzh", -1)
                dictionaryTitleIndex.Add("zy", -1)
                dictionaryTitleIndex.Add("kmdm", -1)
                dictionaryTitleIndex.Add("kmmc", -1)
                dictionaryTitleIndex.Add("jfje", -1)
                dictionaryTitleIndex.Add("dfje", -1)
                ' zdr and shr are registered but never searched for or checked, so they stay -1.
                ' Makers and reviewers come from UpdateVch instead.
                dictionaryTitleIndex.Add("zdr", -1)
                dictionaryTitleIndex.Add("shr", -1)
                dictionaryTitleIndex.Add("fjs", -1)
                ' The six auxiliary-type headers are keyed by their own text, so AddVchRow can
                ' look up a column directly by the type name found in an account's listcode.
                dictionaryTitleIndex.Add("客户", -1)
                dictionaryTitleIndex.Add("供应商", -1)
                dictionaryTitleIndex.Add("职员", -1)
                dictionaryTitleIndex.Add("项目", -1)
                dictionaryTitleIndex.Add("部门", -1)
                dictionaryTitleIndex.Add("存货", -1)
                dictionaryTitleIndex.Add("自定义辅助核算类别", -1)
                dictionaryTitleIndex.Add("自定义辅助核算编码", -1)
                dictionaryTitleIndex.Add("sl", -1)
                dictionaryTitleIndex.Add("dj", -1)
                dictionaryTitleIndex.Add("ybje", -1)
                dictionaryTitleIndex.Add("bb", -1)
                dictionaryTitleIndex.Add("hl", -1)
                ' Header scan over rows 0 to 10, ending after the row that holds 汇率.
                For r As Integer = 0 To _DtAcctDetail.Rows.Count - 1 Step 1

                    If r > 10 Then
                        Exit For
                    End If
                    If dictionaryTitleIndex("hl") <> -1 Then
                        Exit For
                    End If
                    For sC = 0 To _DtAcctDetail.Columns.Count - 1
                        sCode = FormatValue(_DtAcctDetail.Rows(r).Item(sC), Enums.iDataFormat.iString).ToString().Trim()
                        If sCode = "日期" AndAlso dictionaryTitleIndex("rq") = -1 Then
                            dictionaryTitleIndex("rq") = sC
                        End If
                        If sCode = "凭证号" AndAlso dictionaryTitleIndex("pzh") = -1 Then
                            dictionaryTitleIndex("pzh") = sC
                        End If

                        If sCode = "借方金额" AndAlso dictionaryTitleIndex("jfje") = -1 Then
                            dictionaryTitleIndex("jfje") = sC
                        End If
                        If sCode = "贷方金额" AndAlso dictionaryTitleIndex("dfje") = -1 Then
                            dictionaryTitleIndex("dfje") = sC
                        End If
                        If sCode = "附件数" AndAlso dictionaryTitleIndex("fjs") = -1 Then
                            dictionaryTitleIndex("fjs") = sC
                        End If
                        If sCode = "摘要" AndAlso dictionaryTitleIndex("zy") = -1 Then
                            dictionaryTitleIndex("zy") = sC
                        End If
                        If sCode = "科目代码" AndAlso dictionaryTitleIndex("kmdm") = -1 Then
                            dictionaryTitleIndex("kmdm") = sC
                        End If
                        If sCode = "科目名称" AndAlso dictionaryTitleIndex("kmmc") = -1 Then
                            dictionaryTitleIndex("kmmc") = sC
                        End If
                        If sCode = "客户" AndAlso dictionaryTitleIndex("客户") = -1 Then
                            dictionaryTitleIndex("客户") = sC
                        End If
                        If sCode = "供应商" AndAlso dictionaryTitleIndex("供应商") = -1 Then
                            dictionaryTitleIndex("供应商") = sC
                        End If
                        If sCode = "职员" AndAlso dictionaryTitleIndex("职员") = -1 Then
                            dictionaryTitleIndex("职员") = sC
                        End If
                        If sCode = "项目" AndAlso dictionaryTitleIndex("项目") = -1 Then
                            dictionaryTitleIndex("项目") = sC
                        End If


                        If sCode = "部门" AndAlso dictionaryTitleIndex("部门") = -1 Then
                            dictionaryTitleIndex("部门") = sC
                        End If
                        If sCode = "存货" AndAlso dictionaryTitleIndex("存货") = -1 Then
                            dictionaryTitleIndex("存货") = sC
                        End If
                        If sCode = "自定义辅助核算类别" AndAlso dictionaryTitleIndex("自定义辅助核算类别") = -1 Then
                            dictionaryTitleIndex("自定义辅助核算类别") = sC
                        End If
                        If sCode = "自定义辅助核算编码" AndAlso dictionaryTitleIndex("自定义辅助核算编码") = -1 Then
                            dictionaryTitleIndex("自定义辅助核算编码") = sC
                        End If


                        If sCode = "数量" AndAlso dictionaryTitleIndex("sl") = -1 Then
                            dictionaryTitleIndex("sl") = sC
                        End If
                        If sCode = "单价" AndAlso dictionaryTitleIndex("dj") = -1 Then
                            dictionaryTitleIndex("dj") = sC
                        End If
                        If sCode = "原币金额" AndAlso dictionaryTitleIndex("ybje") = -1 Then
                            dictionaryTitleIndex("ybje") = sC
                        End If
                        If sCode = "币别" AndAlso dictionaryTitleIndex("bb") = -1 Then
                            dictionaryTitleIndex("bb") = sC
                        End If
                        If sCode = "汇率" AndAlso dictionaryTitleIndex("hl") = -1 Then
                            dictionaryTitleIndex("hl") = sC
                        End If
                    Next
                Next

                ' Every searched header, including the auxiliary and currency columns, must be
                ' present, or the sheet is skipped.
                If dictionaryTitleIndex("rq") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("pzh") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("fjs") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("jfje") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("dfje") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("zy") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("kmdm") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("kmmc") = -1 Then
                    Continue For
                End If

                If dictionaryTitleIndex("客户") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("供应商") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("职员") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("项目") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("部门") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("存货") = -1 Then
                    Continue For
                End If

                If dictionaryTitleIndex("自定义辅助核算编码") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("自定义辅助核算类别") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("sl") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("dj") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("ybje") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("bb") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("hl") = -1 Then
                    Continue For
                End If
                ' Rows from 1 onward are passed on. AddVchRow drops blank rows and rows whose 凭证号
                ' cell repeats the header.
                For r As Integer = 1 To _DtAcctDetail.Rows.Count - 1 Step 1

                    AddVchRow(dictionaryTitleIndex, _DtAcctDetail.Rows(r))

                Next
            Next


        Next
    End Sub
    ''' <summary>
    ''' Builds one Vch from a template row. A line whose account code is not in the account list is
    ''' dropped rather than added.
    ''' </summary>
    Private Sub AddVchRow(ByVal dictIndex As Dictionary(Of String, Integer), ByVal dr As Global.System.Data.DataRow)
        Dim iTitleRow As Integer
        Dim OutAccount As Account
        Dim vchItem As Vch = New Vch
        ' A row needs both a date and an account code.
        If FormatValue(dr(dictIndex("rq")), Enums.iDataFormat.iString) = "" OrElse FormatValue(dr(dictIndex("kmdm")), Enums.iDataFormat.iString) = "" Then
            Return
        End If
        If FormatValue(dr(dictIndex("pzh")), Enums.iDataFormat.iString) <> "凭证号" Then
            iTitleRow = 0
        Else
            iTitleRow = 1
        End If
        If iTitleRow Then Return
        vchItem.VchNO = CStr(FormatValue(dr(dictIndex("pzh")), Enums.iDataFormat.iString))
        ' The date is kept as text. UpdateVchRow later matches it by exact string equality against
        ' the voucher-list date, and TransferVoucher takes the period from characters 5 and 6 of
        ' it.
        vchItem.VchDate = CStr(FormatValue(dr(dictIndex("rq")), Enums.iDataFormat.iString))
        vchItem.AttachCount = CInt(FormatValue(dr(dictIndex("fjs")), Enums.iDataFormat.iInteger))
        vchItem.Summary = CStr(FormatValue(dr(dictIndex("zy")), Enums.iDataFormat.iString))
        vchItem.AcctCode = CStr(FormatValue(dr(dictIndex("kmdm")), Enums.iDataFormat.iString))
        vchItem.AcctName = CStr(FormatValue(dr(dictIndex("kmmc")), Enums.iDataFormat.iString))
        vchItem.Debit = CDbl(FormatValue(dr(dictIndex("jfje")), Enums.iDataFormat.iCurrency))
        vchItem.Credit = CDbl(FormatValue(dr(dictIndex("dfje")), Enums.iDataFormat.iCurrency))
        ' The lookup compares the whole code cell exactly with the account-list codes, without
        ' splitting on underscores. Only lines whose account is found get their quantity, price,
        ' currency and auxiliary fields.
        OutAccount = GetOutAccount(vchItem.AcctCode)
        If OutAccount.AcctCode Is Nothing Then
            Return
        Else
            vchItem.Num = CDbl(FormatValue(dr(dictIndex("sl")), Enums.iDataFormat.iCurrency))
            ' The unit comes from the account's 数量 column, not from the voucher row.
            vchItem.Unit = OutAccount.sldw
            vchItem.Price = CDbl(FormatValue(dr(dictIndex("dj")), Enums.iDataFormat.iCurrency))
            vchItem.ForAmount = CDbl(FormatValue(dr(dictIndex("ybje")), Enums.iDataFormat.iCurrency))
            vchItem.ForCode = CStr(FormatValue(dr(dictIndex("bb")), Enums.iDataFormat.iString))
            vchItem.Exchange = CDbl(FormatValue(dr(dictIndex("hl")), Enums.iDataFormat.iCurrency))
            ' Names and persons start empty. UpdateVchRow later fills Person1 and Person2, and
            ' nothing in this class fills the ProjName fields.
            vchItem.Person1 = ""
            vchItem.Person2 = ""
            vchItem.ProjName1 = ""
            vchItem.ProjCode1 = ""
            vchItem.ProjName2 = ""
            vchItem.ProjCode2 = ""
            vchItem.ProjName3 = ""
            vchItem.ProjCode3 = ""
            vchItem.ProjName4 = ""
            vchItem.ProjCode4 = ""
            vchItem.ProjName5 = ""
            vchItem.ProjCode5 = ""
            vchItem.ProjName6 = ""
            vchItem.ProjCode6 = ""
            ' For each of the account's auxiliary types, in listcode order, the code comes from
            ' the column named after that type when it is one of these six. Any other type reads
            ' the shared 自定义辅助核算编码 column, so two custom types on one account receive the same
            ' code.
            Dim builtInTypes As List(Of String) = New List(Of String)
            builtInTypes.AddRange(New String() {"客户", "供应商", "职员", "项目", "部门", "存货"})
            If OutAccount.listcode.Count > 0 Then
                If builtInTypes.Contains(OutAccount.listcode(0)) Then
                    vchItem.ProjCode1 = CStr(FormatValue(dr(dictIndex(OutAccount.listcode(0))), Enums.iDataFormat.iString))
                Else
                    vchItem.ProjCode1 = CStr(FormatValue(dr(dictIndex("自定义辅助核算编码")), Enums.iDataFormat.iString))
                End If
            End If
            If OutAccount.listcode.Count > 1 Then
                If builtInTypes.Contains(OutAccount.listcode(1)) Then
                    vchItem.ProjCode2 = CStr(FormatValue(dr(dictIndex(OutAccount.listcode(1))), Enums.iDataFormat.iString))
                Else
                    vchItem.ProjCode2 = CStr(FormatValue(dr(dictIndex("自定义辅助核算编码")), Enums.iDataFormat.iString))
                End If
            End If
            If OutAccount.listcode.Count > 2 Then
                If builtInTypes.Contains(OutAccount.listcode(2)) Then
                    vchItem.ProjCode3 = CStr(FormatValue(dr(dictIndex(OutAccount.listcode(2))), Enums.iDataFormat.iString))
                Else
                    vchItem.ProjCode3 = CStr(FormatValue(dr(dictIndex("自定义辅助核算编码")), Enums.iDataFormat.iString))
                End If
            End If
            If OutAccount.listcode.Count > 3 Then
                If builtInTypes.Contains(OutAccount.listcode(3)) Then
                    vchItem.ProjCode4 = CStr(FormatValue(dr(dictIndex(OutAccount.listcode(3))), Enums.iDataFormat.iString))
                Else
                    vchItem.ProjCode4 = CStr(FormatValue(dr(dictIndex("自定义辅助核算编码")), Enums.iDataFormat.iString))
                End If
            End If
            If OutAccount.listcode.Count > 4 Then
                If builtInTypes.Contains(OutAccount.listcode(4)) Then
                    vchItem.ProjCode5 = CStr(FormatValue(dr(dictIndex(OutAccount.listcode(4))), Enums.iDataFormat.iString))
                Else
                    vchItem.ProjCode5 = CStr(FormatValue(dr(dictIndex("自定义辅助核算编码")), Enums.iDataFormat.iString))
                End If
            End If
            If OutAccount.listcode.Count > 5 Then
                If builtInTypes.Contains(OutAccount.listcode(5)) Then
                    vchItem.ProjCode6 = CStr(FormatValue(dr(dictIndex(OutAccount.listcode(5))), Enums.iDataFormat.iString))
                Else
                    vchItem.ProjCode6 = CStr(FormatValue(dr(dictIndex("自定义辅助核算编码")), Enums.iDataFormat.iString))
                End If
            End If
        End If
        CType(CurrentRowItem.ExpPara(VchList), List(Of Vch)).Add(vchItem)
    End Sub
    ''' <summary>
    ''' Adds makers and reviewers to the voucher lines already created by ReadVch. It reads every
    ''' workbook whose name starts with 凭证列表, and every sheet in it whose name contains that text.
    ''' </summary>
    Private Sub UpdateVch()
        Dim dictionaryTitleIndex As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)
        Dim _DtAcctDetail As DataTable
        Dim _DtCode As DataTable
        Dim sCode As String
        Dim _Dp As DataProvider
        Dim _argList() As String = Strings.Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i As Integer = 0 To _argList.Length - 1 Step 1
            Dim fileName As String = FileOperator.GetFileNameWOExt(_argList(i))
            If Not fileName Like "凭证列表*" Then
                Continue For
            End If
            _Dp = ConnectService.Instance.CreateProviderFrom(
                           Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, _argList(i))
            _DtCode = SQLOperator.GetTables(_Dp, "")
            If CheckEmpty(_DtCode) Then Continue For
            For k As Integer = 0 To _DtCode.Rows.Count - 1 Step 1
                Dim tablename As String = CStr(_DtCode.Rows(k).Item("TABLE_NAME"))
                If Not tablename Like "*凭证列表*" Then
                    Continue For
                End If
                _Dp.CommandText = "select * from [" & tablename & "]"
                _DtAcctDetail = _Dp.GetDataTable
                dictionaryTitleIndex = New Dictionary(Of String, Integer)
                dictionaryTitleIndex.Add("rq", -1)
                dictionaryTitleIndex.Add("pzzh", -1)
                dictionaryTitleIndex.Add("zy", -1)
                dictionaryTitleIndex.Add("km", -1)
                dictionaryTitleIndex.Add("zdr", -1)
                dictionaryTitleIndex.Add("shr", -1)
                ' Header scan over rows 0 to 10, ending after the row that holds 审核人. All six
                ' headers are required.
                For r As Integer = 0 To _DtAcctDetail.Rows.Count - 1 Step 1

                    If r > 10 Then
                        Exit For
                    End If
                    If dictionaryTitleIndex("shr") <> -1 Then
                        Exit For
                    End If
                    For sC = 0 To _DtAcctDetail.Columns.Count - 1
                        sCode = FormatValue(_DtAcctDetail.Rows(r).Item(sC), Enums.iDataFormat.iString).ToString().Trim()
                        If sCode = "日期" AndAlso dictionaryTitleIndex("rq") = -1 Then
                            dictionaryTitleIndex("rq") = sC
                        End If
                        If sCode = "凭证字号" AndAlso dictionaryTitleIndex("pzzh") = -1 Then
                            dictionaryTitleIndex("pzzh") = sC
                        End If
                        If sCode = "科目" AndAlso dictionaryTitleIndex("km") = -1 Then
                            dictionaryTitleIndex("km") = sC
                        End If
                        If sCode = "制单人" AndAlso dictionaryTitleIndex("zdr") = -1 Then
                            dictionaryTitleIndex("zdr") = sC
                        End If
                        If sCode = "审核人" AndAlso dictionaryTitleIndex("shr") = -1 Then
                            dictionaryTitleIndex("shr") = sC
                        End If
                        If sCode = "摘要" AndAlso dictionaryTitleIndex("zy") = -1 Then
                            dictionaryTitleIndex("zy") = sC
                        End If

                    Next
                Next

                If dictionaryTitleIndex("rq") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("pzzh") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("km") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("zy") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("zdr") = -1 Then
                    Continue For
                End If
                If dictionaryTitleIndex("shr") = -1 Then
                    Continue For
                End If

                ' Data rows start at index 3, and rows missing a date, 凭证字号 or 科目 are skipped.
                For r As Integer = 3 To _DtAcctDetail.Rows.Count - 1 Step 1
                    If FormatValue(_DtAcctDetail.Rows(r).Item(dictionaryTitleIndex("rq")), Enums.iDataFormat.iString).ToString().Trim = "" Or FormatValue(_DtAcctDetail.Rows(r).Item(dictionaryTitleIndex("pzzh")), Enums.iDataFormat.iString).ToString().Trim = "" Or FormatValue(_DtAcctDetail.Rows(r).Item(dictionaryTitleIndex("km")), Enums.iDataFormat.iString).ToString().Trim = "" Then
                        Continue For
                    End If
                    ' A row whose date cell reads 日期 is a repeated header and does nothing.
                    If FormatValue(_DtAcctDetail.Rows(r).Item(dictionaryTitleIndex("rq")), Enums.iDataFormat.iString).ToString().Trim = "日期" Then
                    Else
                        ' A forward scan starts at every row that passes the tests above. A
                        ' voucher whose later lines also carry a date and number is therefore
                        ' scanned again from each of those lines.
                        UpdateVchRow(r, dictionaryTitleIndex, _DtAcctDetail)
                    End If

                Next
            Next

        Next
    End Sub
    ''' <summary>
    ''' Takes the date, voucher number, maker and reviewer from the starting row. It then walks down
    ''' the rows that belong to the same voucher, recording auxiliary item names in dicHS and
    ''' stamping the maker and reviewer onto the matching Vch.
    ''' </summary>
    Private Sub UpdateVchRow(ByVal iIndex As Integer, ByVal dictIndex As Dictionary(Of String, Integer), ByVal dtTemp As DataTable)
        Dim vchListTemp As List(Of Vch)
        Dim rowIndex As Integer
        Dim vchItem As Vch = New Vch
        Dim srq As String = ""
        Dim sPzh As String = ""
        Dim sAcct As String = ""
        Dim sZDR As String = ""
        Dim sSH As String = ""
        Dim j1 As Integer
        If FormatValue(dtTemp.Rows(iIndex).Item(dictIndex("rq")), Enums.iDataFormat.iString).ToString().Trim = "" Or FormatValue(dtTemp.Rows(iIndex).Item(dictIndex("pzzh")), Enums.iDataFormat.iString).ToString().Trim = "" Or FormatValue(dtTemp.Rows(iIndex).Item(dictIndex("km")), Enums.iDataFormat.iString).ToString().Trim = "" Then
            Return
        End If
        srq = CStr(FormatValue(dtTemp.Rows(iIndex).Item(dictIndex("rq")), Enums.iDataFormat.iString))
        ' The voucher number is the text after the first hyphen, so 记-12 gives 12, which is
        ' matched against the 凭证号 text that ReadVch stored. A 凭证字号 without a hyphen raises an
        ' index error.
        sPzh = FormatValue(dtTemp.Rows(iIndex).Item(dictIndex("pzzh")), Enums.iDataFormat.iString).ToString().Split(New Char() {"-"c})(1).Trim
        sZDR = CStr(FormatValue(dtTemp.Rows(iIndex).Item(dictIndex("zdr")), Enums.iDataFormat.iString))
        sSH = CStr(FormatValue(dtTemp.Rows(iIndex).Item(dictIndex("shr")), Enums.iDataFormat.iString))
        For rowIndex = iIndex To dtTemp.Rows.Count - 1 Step 1
            ' Only 科目 cells that still contain a space after trimming are used. The code is the
            ' text before the first space and the name is the second space-separated piece, as in
            ' 1122_C01 应收账款_客户A.
            If FormatValue(dtTemp.Rows(rowIndex).Item(dictIndex("km")), Enums.iDataFormat.iString).ToString() = "" Or FormatValue(dtTemp.Rows(rowIndex).Item(dictIndex("km")), Enums.iDataFormat.iString).ToString().Trim().Contains(" ") = False Then
                Continue For
            End If
            Dim sKM As String = FormatValue(dtTemp.Rows(rowIndex).Item(dictIndex("km")), Enums.iDataFormat.iString).ToString().Split(New Char() {" "c})(0)
            Dim sProjName As String = FormatValue(dtTemp.Rows(rowIndex).Item(dictIndex("km")), Enums.iDataFormat.iString).ToString().Split(New Char() {" "c})(1)
            Dim c() As String
            Dim f() As String
            ' When the code has underscores, its first part is the account used for matching, and
            ' each later code part is paired with a name part for dicHS. Without underscores, the
            ' whole code is the account.
            If sKM.Contains("_") Then
                sAcct = sKM.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries)(0)
                c = sKM.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries)
                f = sProjName.Split(New String() {"_"}, System.StringSplitOptions.RemoveEmptyEntries)

                Dim OutAccount As Account = GetOutAccount(sAcct)
                If OutAccount.listcode.Count > 0 Then
                    If dicHS.ContainsKey(OutAccount.listcode(0)) Then
                        If dicHS(OutAccount.listcode(0)).ContainsKey(c(1)) Then
                            ' Code segments (c) and name segments (f) are aligned from the right,
                            ' so f(k + f.Length - c.Length) pairs code segment k with its name.
                            ' For the code "1122_C01" (two segments) and the name "资产_应收账款_客户A"
                            ' (three segments), k = 1 gives f(1 + 3 - 2) = f(2) = "客户A". Extra
                            ' leading parent names in the name text are therefore passed over.
                            dicHS(OutAccount.listcode(0))(c(1)) = f(1 + f.Length - c.Length)
                        Else
                            dicHS(OutAccount.listcode(0)).Add(c(1), f(1 + f.Length - c.Length))
                        End If
                    End If
                End If
                If OutAccount.listcode.Count > 1 Then
                    If dicHS.ContainsKey(OutAccount.listcode(1)) Then
                        If dicHS(OutAccount.listcode(1)).ContainsKey(c(2)) Then
                            dicHS(OutAccount.listcode(1))(c(2)) = f(2 + f.Length - c.Length)
                        Else
                            dicHS(OutAccount.listcode(1)).Add(c(2), f(2 + f.Length - c.Length))
                        End If
                    End If
                End If
                If OutAccount.listcode.Count > 2 Then
                    If dicHS.ContainsKey(OutAccount.listcode(2)) Then
                        If dicHS(OutAccount.listcode(2)).ContainsKey(c(3)) Then
                            dicHS(OutAccount.listcode(2))(c(3)) = f(3 + f.Length - c.Length)
                        Else
                            dicHS(OutAccount.listcode(2)).Add(c(3), f(3 + f.Length - c.Length))
                        End If
                    End If
                End If
                If OutAccount.listcode.Count > 3 Then
                    If dicHS.ContainsKey(OutAccount.listcode(3)) Then
                        If dicHS(OutAccount.listcode(3)).ContainsKey(c(4)) Then
                            dicHS(OutAccount.listcode(3))(c(4)) = f(4 + f.Length - c.Length)
                        Else
                            dicHS(OutAccount.listcode(3)).Add(c(4), f(4 + f.Length - c.Length))
                        End If
                    End If
                End If
                If OutAccount.listcode.Count > 4 Then
                    If dicHS.ContainsKey(OutAccount.listcode(4)) Then
                        If dicHS(OutAccount.listcode(4)).ContainsKey(c(5)) Then
                            dicHS(OutAccount.listcode(4))(c(5)) = f(5 + f.Length - c.Length)
                        Else
                            dicHS(OutAccount.listcode(4)).Add(c(5), f(5 + f.Length - c.Length))
                        End If
                    End If
                End If
                If OutAccount.listcode.Count > 5 Then
                    If dicHS.ContainsKey(OutAccount.listcode(5)) Then
                        If dicHS(OutAccount.listcode(5)).ContainsKey(c(6)) Then
                            dicHS(OutAccount.listcode(5))(c(6)) = f(6 + f.Length - c.Length)
                        Else
                            dicHS(OutAccount.listcode(5)).Add(c(6), f(6 + f.Length - c.Length))
                        End If
                    End If
                End If
            Else
                sAcct = sKM
            End If

            ' The lookup key is the date text, the voucher number and the base account, all
            ' compared as exact strings. The first Vch that matches is the one updated.
            vchListTemp = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
            vchItem = New Vch
            For j1 = 0 To vchListTemp.Count - 1 Step 1
                If vchListTemp(j1).VchDate = srq And vchListTemp(j1).VchNO = sPzh And vchListTemp(j1).AcctCode = sAcct Then
                    vchItem = vchListTemp(j1)
                    Exit For
                End If
            Next
            ' A Nothing AcctCode means nothing matched. Otherwise the updated copy is stored back
            ' at j1, which Exit For left on the matched index, because Vch is a structure.
            If Not vchItem.AcctCode Is Nothing Then
                vchItem.Person1 = sZDR
                vchItem.Person2 = sSH
                vchListTemp(j1) = vchItem
                CurrentRowItem.ExpPara(VchList) = vchListTemp
            End If
            ' The scan ends at the last row of the sheet.
            If rowIndex = dtTemp.Rows.Count - 1 Then
                Return
            End If
            ' The scan also ends when the next row has summary, date, 凭证字号 and 科目 all filled,
            ' which marks the first line of the next voucher. Rows in between with a blank date or
            ' number still belong to this voucher.
            If FormatValue(dtTemp.Rows(rowIndex + 1).Item(dictIndex("zy")).ToString().Trim(), Enums.iDataFormat.iString) <> "" And FormatValue(dtTemp.Rows(rowIndex + 1).Item(dictIndex("rq")), Enums.iDataFormat.iString).ToString().Trim() <> "" And FormatValue(dtTemp.Rows(rowIndex + 1).Item(dictIndex("pzzh")), Enums.iDataFormat.iString).ToString().Trim() <> "" And FormatValue(dtTemp.Rows(rowIndex + 1).Item(dictIndex("km")), Enums.iDataFormat.iString).ToString().Trim() <> "" Then
                Return
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reads fixed-asset sheets from every workbook in the list, with no file-name test, using
    ''' sheets whose name contains 固定资产. A sheet counts only when its 编制单位 text equals the current
    ''' row item's CompanyName and the year in its sheet name equals the row item's year. The period
    ''' also comes from the sheet name.
    ''' </summary>
    Private Sub ReadFA()
        Dim _DtCode As DataTable
        Dim _DtAcctDetail As DataTable
        Dim i As Integer
        Dim sFileList As List(Of String) = New List(Of String)
        Dim sCode As String
        Dim tablename As String
        Dim sCompany As String = ""
        Dim isFATitle As Boolean = False
        Dim _Dp As DataProvider
        ''遍历所有表格
        Dim _argList() As String = Strings.Split(Me.CurrentMainConfig.ConnectParamter.DataBase, ";")
        For i = 0 To _argList.Length - 1
            ' A provider is opened for every path in the list, whatever its file name.
            _Dp = ConnectService.Instance.CreateProviderFrom(
                          Me.CurrentMainConfig.MainConn, ConnectService.UpdateCate.DataBase, _argList(i))
            _DtCode = SQLOperator.GetTables(_Dp, "")
            If CheckEmpty(_DtCode) Then Continue For
            For ic = 0 To _DtCode.Rows.Count - 1
                tablename = CStr(_DtCode.Rows(ic).Item("TABLE_NAME"))
                If Not tablename Like "*固定资产*" Then Continue For
                _Dp.CommandText = "select * from [" & tablename & "]"
                _DtAcctDetail = _Dp.GetDataTable
                If Not CheckEmpty(_DtAcctDetail) AndAlso _DtAcctDetail.Rows.Count >= 4 Then

                Else
                    Continue For
                End If

                sCompany = ""
                Dim iPeriod As Integer = 0
                Dim iYear As Integer = 0
                isFATitle = False
                ' Only rows 0 to 5 are searched for the company line and the 资产编码 header.
                For r = 0 To _DtAcctDetail.Rows.Count - 1
                    If r > 5 Then
                        Exit For
                    End If
                    For c = 0 To _DtAcctDetail.Columns.Count - 1
                        sCode = CStr(FormatValue(_DtAcctDetail.Rows(r).Item(c), Enums.iDataFormat.iString))

                        If sCompany = "" AndAlso sCode.IndexOf("编制单位") > -1 Then
                            ' The first cell containing 编制单位 supplies the company, with the 编制单位：
                            ' prefix removed. If the cell uses a different colon, the prefix
                            ' stays, and the company comparison below does not match.
                            sCompany = sCode.Replace("编制单位：", "")
                        End If
                        If sCode = "资产编码" Then
                            isFATitle = True
                        End If
                    Next
                Next

                ' A sheet without a company line is skipped silently. A sheet that has a company
                ' line but no 资产编码 header aborts collection with an error.
                If sCompany = "" Then Continue For
                If Not isFATitle Then Throw New Exception("固定资产文件格式有误，需要在[资产名称]列前添加[资产编码]列")
                ' The length test requires at least 11 characters, which is enough for the prefix,
                ' year and period when the name starts with 固定资产_.
                If tablename.IndexOf("固定资产_") > -1 AndAlso tablename.Length > 10 Then

                    ' The four characters after 固定资产_ give the year and the next two give the
                    ' period, so 固定资产_<year>03 yields period 3. The text is converted implicitly
                    ' to Integer, so non-digits there raise a conversion error.
                    iYear = tablename.Substring(tablename.IndexOf("固定资产_") + 5, 4)
                    iPeriod = tablename.Substring(tablename.IndexOf("固定资产_") + 9, 2)
                End If
                ' A sheet whose name yields no year is skipped.
                If iYear = 0 Then Continue For
                ' CompanyName is the account name taken from the balance file name, so the 编制单位
                ' text must equal it exactly.
                If sCompany <> CurrentRowItem.CompanyName OrElse iYear <> CurrentRowItem.Year Then Continue For
                ' Keyed on company, year and period, so a second sheet or workbook for the same
                ' period is ignored. sFileList is local, so this check does not carry over between
                ' row items.
                If sFileList.Contains(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod) Then Continue For
                sFileList.Add(CurrentRowItem.CompanyName & "/" & CurrentRowItem.Year & "/" & iPeriod)
                ' Rows 0 and 1 are skipped; AddFA also drops blank rows and header rows among the
                ' rest.
                For ir As Integer = 2 To _DtAcctDetail.Rows.Count - 1
                    AddFA(iPeriod, _DtAcctDetail.Rows(ir))
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Builds one FA from fixed column positions rather than headers. The columns are 0 FACode, 1
    ''' FAName, 2 FADate, 3 FAOrgValue, 4 FAYear, 5 FADeprMethod, 7 FARate, 8 QCLJZJ, 10 JZ, 11
    ''' MonthZJ, 12 QMLJZJ, 13 FYKM, 14 ZJKM and 15 RLDate. Columns 6 and 9 are not read.
    ''' </summary>
    Private Sub AddFA(ByVal iPeriod As Integer, ByVal dr As Global.System.Data.DataRow)
        Dim iTitleRow As Integer
        Dim faItem As FA
        ' A row needs both an asset code in column 0 and a name in column 1.
        If FormatValue(dr(0), Enums.iDataFormat.iString) = "" OrElse FormatValue(dr(1), Enums.iDataFormat.iString) = "" Then
            Return
        End If
        If FormatValue(dr(0), Enums.iDataFormat.iString) <> "资产编码" Then
            iTitleRow = 0
        Else
            iTitleRow = 1
        End If
        If iTitleRow Then Return
        ' faItem is a structure, so its fields can be set without New.
        faItem.IntPeriod = iPeriod
        faItem.FACode = CStr(FormatValue(dr(0), Enums.iDataFormat.iString))
        faItem.FAName = CStr(FormatValue(dr(1), Enums.iDataFormat.iString))
        faItem.FADate = CStr(FormatValue(dr(2), Enums.iDataFormat.iString))
        faItem.FAOrgValue = CDbl(FormatValue(dr(3), Enums.iDataFormat.iCurrency))
        faItem.FAYear = CInt(FormatValue(dr(4), Enums.iDataFormat.iCurrency))
        faItem.FADeprMethod = CStr(FormatValue(dr(5), Enums.iDataFormat.iString))
        faItem.FARate = CDbl(FormatValue(dr(7), Enums.iDataFormat.iCurrency))
        faItem.QCLJZJ = CDbl(FormatValue(dr(8), Enums.iDataFormat.iCurrency))
        faItem.JZ = CDbl(FormatValue(dr(10), Enums.iDataFormat.iCurrency))
        faItem.MonthZJ = CDbl(FormatValue(dr(11), Enums.iDataFormat.iCurrency))
        faItem.QMLJZJ = CDbl(FormatValue(dr(12), Enums.iDataFormat.iCurrency))
        faItem.FYKM = CStr(FormatValue(dr(13), Enums.iDataFormat.iString))
        faItem.ZJKM = CStr(FormatValue(dr(14), Enums.iDataFormat.iString))
        faItem.RLDate = CStr(FormatValue(dr(15), Enums.iDataFormat.iString))
        CType(CurrentRowItem.ExpPara(FAList), List(Of FA)).Add(faItem)
    End Sub

    ''' <summary>
    ''' Searches the current row item's account list linearly by exact code. When nothing matches,
    ''' it returns a default Account whose strings and listcode are all Nothing. Callers detect that
    ''' case by comparing AcctCode with "" or testing it for Nothing.
    ''' </summary>
    Private Function GetOutAccount(ByVal sAcctCode As String) As Account

        Dim _AccountList As List(Of Account) = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))

        For i = 0 To _AccountList.Count - 1
            If _AccountList(i).AcctCode = sAcctCode Then
                Return _AccountList(i)
            End If
        Next
        Return New Account
    End Function
    ''' <summary>
    ''' Passes the base class's definition table straight to the transfer.
    ''' </summary>
    Protected Overrides Function TransferDefine() As Boolean
        '定义数据 - 年度信息表SYS_PERIOD
        '定义参数SYS_DEFINE：账套名称，账套路径，最大最小期间，会计制度，凭证精度
        Dim _Dt As DataTable = GetDefineData()

        Return CurrentTransfer.TranData(_Dt)
    End Function
    Protected Overrides Function TransferPeriod() As Boolean
        '年度信息表SYS_PERIOD
        Dim sSQL As String
        ' Builds the period SQL for all periods through the base helper and returns the transfer's
        ' result for it.
        sSQL = GetPeriodSQL(Enums.ePeriodType.iAll, 0)
        Return CurrentTransfer.TranData(sSQL)
    End Function


    ''' <summary>
    ''' Writes one Project row per item collected in dicHS, using the type text as ProjTypeCode.
    ''' Every row is flat: level 1, detail, with no parent.
    ''' </summary>
    Protected Overrides Function TransferProject() As Boolean
        Dim sPath As String = ""
        Dim Dt As DataTable
        Dt = New DataTable("Project")
        Dt.Columns.Add("ProjTypeCode", GetType(String))
        Dt.Columns.Add("ProjCode", GetType(String))
        Dt.Columns.Add("ProjName", GetType(String))
        Dt.Columns.Add("ProjParentCode", GetType(String))
        Dt.Columns.Add("ProjLevel", GetType(String))
        Dt.Columns.Add("ProjIsDetail", GetType(String))
        For Each sKey1 As String In dicHS.Keys
            For Each sKey As String In dicHS(sKey1).Keys
                Dim dr As DataRow = Dt.NewRow()
                dr("ProjTypeCode") = sKey1
                dr("ProjCode") = sKey
                dr("ProjName") = dicHS(sKey1)(sKey)
                dr("ProjParentCode") = ""
                dr("ProjLevel") = "1"
                dr("ProjIsDetail") = "1"
                Dt.Rows.Add(dr)
            Next
        Next

        ' The table is written with its schema to a new temporary file, and the path is handed to
        ' TranData. As in the other table-writing Transfer methods here, the table is then cleared
        ' and True is returned whatever TranData reports.
        sPath = System.IO.Path.GetTempFileName
        Dt.WriteXml(sPath, XmlWriteMode.WriteSchema)

        CurrentTransfer.TranData(sPath)
        Dt.Clear()
        Return True
    End Function
    ''' <summary>
    ''' Writes one ProjectType row per key in dicHS, using the type text for both code and name.
    ''' </summary>
    Protected Overrides Function TransferProjectType() As Boolean
        '代表性的参照需要转换代码表和数据表，并且此处表名称即为代码表的名称
        'KEY 代表实际数据表的编码栏，其他字段则代表实际代码表中数据
        Dim sPath As String = ""
        Dim Dt As DataTable
        Dt = New DataTable("ProjectType")
        Dt.Columns.Add("ProjTypeCode", GetType(String))
        Dt.Columns.Add("ProjTypeName", GetType(String))
        For Each sKey As String In dicHS.Keys
            Dim drTemp As DataRow = Dt.NewRow()
            drTemp(0) = sKey
            drTemp(1) = sKey
            Dt.Rows.Add(drTemp)
        Next

        sPath = System.IO.Path.GetTempFileName
        Dt.WriteXml(sPath, XmlWriteMode.WriteSchema)

        CurrentTransfer.TranData(sPath)
        Dt.Clear()
        Return True
    End Function
    ''' <summary>
    ''' Maps an account code to a category number by its first character, under one of three
    ''' accounting-system names. Any other name throws; GetAccounts relies on this to check the
    ''' system name, calling it with code "0".
    ''' </summary>
    Public Function getKMLB(ByVal KJZZ As String, ByVal code As String) As Integer
        Dim KM_LB = 0
        Select Case KJZZ
            ' Under the first system, leading digits 1 to 6 map to 1, 2, 6, 3, 4 and 5, so 6001
            ' gives 5. Any other leading character gives 0.
            Case "2007会计准则"
                ' An empty or blank code makes Substring throw.
                Dim kmstr As String = code.Trim().Substring(0, 1)
                If kmstr = "1" Then
                    KM_LB = 1
                ElseIf kmstr = "2" Then
                    KM_LB = 2
                ElseIf kmstr = "3" Then
                    KM_LB = 6
                ElseIf kmstr = "4" Then
                    KM_LB = 3
                ElseIf kmstr = "5" Then
                    KM_LB = 4
                ElseIf kmstr = "6" Then
                    KM_LB = 5
                Else
                    KM_LB = 0
                End If
            ' Under the second system, leading digits 1 to 6 map to themselves, so 6001 gives 6.
            Case "2013小企业"
                Dim kmstr As String = code.Trim().Substring(0, 1)
                If kmstr = "1" Then
                    KM_LB = 1
                ElseIf kmstr = "2" Then
                    KM_LB = 2
                ElseIf kmstr = "3" Then
                    KM_LB = 3
                ElseIf kmstr = "4" Then
                    KM_LB = 4
                ElseIf kmstr = "5" Then
                    KM_LB = 5
                ElseIf kmstr = "6" Then
                    KM_LB = 6
                Else
                    KM_LB = 0
                End If

            ' Under the third system, 1 to 3 map to themselves and both 4 and 5 give 5. Other
            ' leading characters, 6 included, give 0.
            Case "民非会计准则"
                Dim kmstr As String = code.Trim().Substring(0, 1)
                If kmstr = "1" Then
                    KM_LB = 1
                ElseIf kmstr = "2" Then
                    KM_LB = 2
                ElseIf kmstr = "3" Then
                    KM_LB = 3
                ElseIf kmstr = "4" Then
                    KM_LB = 5
                ElseIf kmstr = "5" Then
                    KM_LB = 5
                Else
                    KM_LB = 0
                End If
            Case Else
                Throw New Exception("采集失败，科目表名称中未发现会计制度或会计格式错误！《2007会计准则、2013小企业、民非会计准则》")
        End Select
        Return KM_LB
    End Function

    ''' <summary>
    ''' Writes one Account row per entry in the current row item's account list. All rows are flat,
    ''' at level 1 with no parent.
    ''' </summary>
    Protected Overrides Function TransferAccount() As Boolean
        Dim sPath As String = ""
        Dim Dt As DataTable
        Dt = New DataTable("Account")
        Dt.Columns.Add("AcctCode", GetType(String))
        Dt.Columns.Add("AcctName", GetType(String))
        Dt.Columns.Add("AcctCate", GetType(String))
        Dt.Columns.Add("AcctDC", GetType(String))
        Dt.Columns.Add("AcctProjCount", GetType(String))
        Dt.Columns.Add("AcctProjTypeCode1", GetType(String))
        Dt.Columns.Add("AcctProjTypeCode2", GetType(String))
        Dt.Columns.Add("AcctProjTypeCode3", GetType(String))
        Dt.Columns.Add("AcctProjTypeCode4", GetType(String))
        Dt.Columns.Add("AcctProjTypeCode5", GetType(String))
        Dt.Columns.Add("AcctProjTypeCode6", GetType(String))
        Dt.Columns.Add("AcctIsDetail", GetType(String))
        Dt.Columns.Add("AcctLevel", GetType(String))
        Dt.Columns.Add("AcctParent", GetType(String))
        Dt.Columns.Add("FX_SFSLHS", GetType(String))
        Dt.Columns.Add("FX_SLHSUnit", GetType(String))
        Dt.Columns.Add("FX_SFQMTH", GetType(String))
        Dt.Columns.Add("FX_WBBZ", GetType(String))
        Dim dRow As DataRow
        Dim AccountListTemp As List(Of Account) = CType(CurrentRowItem.ExpPara(AccountList), List(Of Account))
        For i = 0 To AccountListTemp.Count - 1
            dRow = Dt.NewRow()
            dRow("AcctCode") = AccountListTemp(i).AcctCode
            ' kjzd was set from the 科目列表 file name in GetAccounts; getKMLB throws here if it is
            ' not one of the three known names.
            dRow("AcctCate") = getKMLB(CType(CurrentRowItem.ExpPara("kjzd"), String), AccountListTemp(i).AcctCode)
            dRow("AcctName") = AccountListTemp(i).AcctName
            ' Direction 贷 becomes -1, and every other text, blank included, becomes 1.
            dRow("AcctDC") = IIf(AccountListTemp(i).AcctDC = "贷", "-1", "1")
            ' AcctProjCount is the number of auxiliary types. Unused type columns stay DBNull in
            ' the new row.
            dRow("AcctProjCount") = AccountListTemp(i).listcode.Count
            If AccountListTemp(i).listcode.Count > 0 Then
                dRow("AcctProjTypeCode1") = AccountListTemp(i).listcode(0)
            End If
            If AccountListTemp(i).listcode.Count > 1 Then
                dRow("AcctProjTypeCode2") = AccountListTemp(i).listcode(1)
            End If
            If AccountListTemp(i).listcode.Count > 2 Then
                dRow("AcctProjTypeCode3") = AccountListTemp(i).listcode(2)
            End If
            If AccountListTemp(i).listcode.Count > 3 Then
                dRow("AcctProjTypeCode4") = AccountListTemp(i).listcode(3)
            End If
            If AccountListTemp(i).listcode.Count > 4 Then
                dRow("AcctProjTypeCode5") = AccountListTemp(i).listcode(4)
            End If
            If AccountListTemp(i).listcode.Count > 5 Then
                dRow("AcctProjTypeCode6") = AccountListTemp(i).listcode(5)
            End If
            dRow("AcctParent") = ""
            dRow("AcctLevel") = "1"
            dRow("AcctIsDetail") = "1"
            ' FX_SFSLHS is 1 whenever the 数量 cell had any text. When that text is 是, it is taken
            ' as a yes flag rather than a unit, so FX_SLHSUnit is left blank.
            dRow("FX_SFSLHS") = IIf(AccountListTemp(i).sldw.Trim = "", 0, 1)
            dRow("FX_SLHSUnit") = IIf(AccountListTemp(i).sldw.Trim = "是", "", AccountListTemp(i).sldw.Trim)

            dRow("FX_SFQMTH") = IIf(AccountListTemp(i).isth, 1, 0)
            dRow("FX_WBBZ") = AccountListTemp(i).wb
            Dt.Rows.Add(dRow)
        Next


        sPath = System.IO.Path.GetTempFileName
        Dt.WriteXml(sPath, XmlWriteMode.WriteSchema)

        CurrentTransfer.TranData(sPath)
        Dt.Clear()
        Return True
    End Function

    ''' <summary>
    ''' Returns the code one level up, where lenList gives each level's code length in order. For
    ''' lenList 4, 6, 8 and the code 112201 (length 6), it returns 1122. A code whose length matches
    ''' the first level, or no level at all, returns an empty string.
    ''' </summary>
    Private Function GetParentCode(ByVal lenList As List(Of Integer), ByVal sAcctCode As String) As String
        GetParentCode = ""
        If sAcctCode = "" Then Return GetParentCode
        If lenList Is Nothing OrElse lenList.Count < 1 Then Return GetParentCode
        For i = 1 To lenList.Count - 1
            If sAcctCode.Length = lenList(i) Then
                GetParentCode = sAcctCode.Substring(0, lenList(i - 1))
                Return GetParentCode
            End If
        Next
    End Function
    ''' <summary>
    ''' Writes one Balance row per BalList entry. The debit and credit opening amounts are turned
    ''' into one figure signed by the account's direction.
    ''' </summary>
    Protected Overrides Function TransferBalance() As Boolean
        Dim sPath As String = ""
        Dim Dt As DataTable
        Dt = New DataTable("Balance")
        Dt.Columns.Add("AcctCode", GetType(String))
        Dt.Columns.Add("ProjCode1", GetType(String))
        Dt.Columns.Add("ProjCode2", GetType(String))
        Dt.Columns.Add("ProjCode3", GetType(String))
        Dt.Columns.Add("ProjCode4", GetType(String))
        Dt.Columns.Add("ProjCode5", GetType(String))
        Dt.Columns.Add("ProjCode6", GetType(String))
        Dt.Columns.Add("BegBal", GetType(String))
        Dt.Columns.Add("BegQty", GetType(String))
        Dt.Columns.Add("FX_CurNO", GetType(String))
        Dt.Columns.Add("FX_CurName", GetType(String))
        Dt.Columns.Add("FX_BAmount_s", GetType(String))
        Dt.Columns.Add("FX_LJ_JF", GetType(String))
        Dt.Columns.Add("FX_LJ_DF", GetType(String))
        Dt.Columns.Add("FX_LJ_JF_WB", GetType(String))
        Dt.Columns.Add("FX_LJ_DF_WB", GetType(String))
        Dt.Columns.Add("FX_LJ_JF_SL", GetType(String))
        Dt.Columns.Add("FX_LJ_DF_SL", GetType(String))
        Dim dRow As DataRow
        Dim balListTemp As List(Of Balance) = CType(CurrentRowItem.ExpPara(BalList), List(Of Balance))
        For i = 0 To balListTemp.Count - 1
            dRow = Dt.NewRow()
            dRow("AcctCode") = balListTemp(i).AcctCode
            dRow("ProjCode1") = balListTemp(i).ProjCode1
            dRow("ProjCode2") = balListTemp(i).ProjCode2
            dRow("ProjCode3") = balListTemp(i).ProjCode3
            dRow("ProjCode4") = balListTemp(i).ProjCode4
            dRow("ProjCode5") = balListTemp(i).ProjCode5
            dRow("ProjCode6") = balListTemp(i).ProjCode6
            Dim OutAccount As Account = GetOutAccount(balListTemp(i).AcctCode)
            ' A base code that is missing from the account list aborts the whole transfer.
            If OutAccount.AcctCode = "" Then
                Throw New Exception("在科目表中未找到科目[" & balListTemp(i).AcctCode & "],无法初始化科目方向！")
            End If
            ' A non-zero credit opening amount takes precedence: it becomes negative for a 借
            ' account and positive for any other direction. Otherwise the debit amount is used,
            ' positive for 借 and negative for others. For example, direction 贷 with B_D 0 and B_C
            ' 200 gives 200.
            If Not balListTemp(i).B_C = 0 Then
                If OutAccount.AcctDC = "借" Then
                    dRow("BegBal") = balListTemp(i).B_C * -1
                Else
                    dRow("BegBal") = balListTemp(i).B_C
                End If
            Else
                If OutAccount.AcctDC = "借" Then
                    dRow("BegBal") = balListTemp(i).B_D
                Else
                    dRow("BegBal") = balListTemp(i).B_D * -1
                End If
            End If

            dRow("BegQty") = balListTemp(i).B_Num
            ' The currency text from the account's 外币 column fills both the number and the name.
            dRow("FX_CurNO") = balListTemp(i).FX_Acct_WBBZ
            dRow("FX_CurName") = balListTemp(i).FX_Acct_WBBZ
            ' The foreign opening amount is debit minus credit, negated for accounts whose
            ' direction is not 借.
            dRow("FX_BAmount_s") = (balListTemp(i).B_WB_D - balListTemp(i).B_WB_C) * IIf(OutAccount.AcctDC = "借", 1, -1)
            dRow("FX_LJ_JF") = balListTemp(i).FX_BAL_LJJF
            dRow("FX_LJ_DF") = balListTemp(i).FX_BAL_LJDF
            dRow("FX_LJ_JF_WB") = balListTemp(i).FX_BAL_WBLJJF
            dRow("FX_LJ_DF_WB") = balListTemp(i).FX_BAL_WBLJDF

            dRow("FX_LJ_JF_SL") = balListTemp(i).FX_BAL_SLLJJF
            dRow("FX_LJ_DF_SL") = balListTemp(i).FX_BAL_SLLJDF


            Dt.Rows.Add(dRow)
        Next


        sPath = System.IO.Path.GetTempFileName
        Dt.WriteXml(sPath, XmlWriteMode.WriteSchema)

        CurrentTransfer.TranData(sPath)
        Dt.Clear()
        Return True
    End Function
    ''' <summary>
    ''' Hands an empty path to TranData and returns its result, without building any table for this
    ''' step.
    ''' </summary>
    Protected Overrides Function TransferBalanceFull() As Boolean
        Dim sPath As String = ""

        Return CurrentTransfer.TranData(sPath)
    End Function
    ''' <summary>
    ''' Writes one Voucher row per Vch collected by ReadVch and completed by UpdateVch.
    ''' </summary>
    Protected Overrides Function TransferVoucher() As Boolean
        Dim sPath As String = ""
        Dim Dt As DataTable
        Dt = New DataTable("Voucher")
        Dt.Columns.Add("Flag", GetType(String))
        Dt.Columns.Add("MakeDate", GetType(String))
        Dt.Columns.Add("IntPeriod", GetType(String))
        Dt.Columns.Add("VchGroup", GetType(String))
        Dt.Columns.Add("GroupNum", GetType(String))
        Dt.Columns.Add("AttachmentCount", GetType(String))
        Dt.Columns.Add("AcctCode", GetType(String))
        Dt.Columns.Add("ProjCode1", GetType(String))
        Dt.Columns.Add("ProjCode2", GetType(String))
        Dt.Columns.Add("ProjCode3", GetType(String))
        Dt.Columns.Add("ProjCode4", GetType(String))
        Dt.Columns.Add("ProjCode5", GetType(String))
        Dt.Columns.Add("ProjCode6", GetType(String))
        Dt.Columns.Add("Summary", GetType(String))
        Dt.Columns.Add("DebitBal", GetType(String))
        Dt.Columns.Add("CreditBal", GetType(String))
        Dt.Columns.Add("DebitQty", GetType(String))
        Dt.Columns.Add("CreditQty", GetType(String))
        Dt.Columns.Add("MakeUser", GetType(String))
        Dt.Columns.Add("FX_CurNO", GetType(String))
        Dt.Columns.Add("FX_CurName", GetType(String))
        Dt.Columns.Add("FX_Price", GetType(String))
        Dt.Columns.Add("FX_Rate", GetType(String))
        Dt.Columns.Add("FX_UnitID", GetType(String))
        Dt.Columns.Add("FX_Amount_s", GetType(String))
        Dim dRow As DataRow
        Dim VchListTemp As List(Of Vch) = CType(CurrentRowItem.ExpPara(VchList), List(Of Vch))
        For i = 0 To VchListTemp.Count - 1
            dRow = Dt.NewRow()
            dRow("Flag") = ""
            dRow("MakeDate") = VchListTemp(i).VchDate
            ' The period is the two characters at positions 5 and 6 of the date text. That is the
            ' month when the text starts with a four-digit year, a separator and a two-digit
            ' month; a shorter date text throws.
            dRow("IntPeriod") = VchListTemp(i).VchDate.Substring(5, 2)
            dRow("VchGroup") = ""
            dRow("GroupNum") = VchListTemp(i).VchNO
            dRow("AttachmentCount") = VchListTemp(i).AttachCount
            dRow("AcctCode") = VchListTemp(i).AcctCode
            dRow("Summary") = VchListTemp(i).Summary
            dRow("DebitBal") = VchListTemp(i).Debit
            dRow("CreditBal") = VchListTemp(i).Credit
            ' Quantity goes to the debit side when the line has no credit amount, and to the
            ' credit side otherwise.
            dRow("DebitQty") = IIf(VchListTemp(i).Credit = 0, VchListTemp(i).Num, 0)
            dRow("CreditQty") = IIf(VchListTemp(i).Credit = 0, 0, VchListTemp(i).Num)
            ' MakeUser is the maker stamped by UpdateVchRow; the reviewer in Person2 is not
            ' exported.
            dRow("MakeUser") = VchListTemp(i).Person1
            dRow("ProjCode1") = VchListTemp(i).ProjCode1
            dRow("ProjCode2") = VchListTemp(i).ProjCode2
            dRow("ProjCode3") = VchListTemp(i).ProjCode3
            dRow("ProjCode4") = VchListTemp(i).ProjCode4
            dRow("ProjCode5") = VchListTemp(i).ProjCode5
            dRow("ProjCode6") = VchListTemp(i).ProjCode6
            dRow("FX_CurNO") = VchListTemp(i).ForCode
            dRow("FX_CurName") = VchListTemp(i).ForCode
            dRow("FX_Price") = VchListTemp(i).Price
            dRow("FX_Rate") = VchListTemp(i).Exchange
            dRow("FX_UnitID") = VchListTemp(i).Unit
            dRow("FX_Amount_s") = VchListTemp(i).ForAmount
            Dt.Rows.Add(dRow)
        Next


        sPath = System.IO.Path.GetTempFileName
        Dt.WriteXml(sPath, XmlWriteMode.WriteSchema)

        CurrentTransfer.TranData(sPath)
        Dt.Clear()
        Return True
    End Function
    ''' <summary>
    ''' Like TransferBalanceFull, this passes an empty path and returns TranData's result without
    ''' building a table.
    ''' </summary>
    Protected Overrides Function TransferICCate() As Boolean
        Dim sPath As String = ""

        Return CurrentTransfer.TranData(sPath)

    End Function
    Protected Overrides Function TransferICType() As Boolean
        Dim sPath As String = ""

        Return CurrentTransfer.TranData(sPath)
    End Function

    Protected Overrides Function TransferICItem() As Boolean
        Dim sPath As String = ""
        Return CurrentTransfer.TranData(sPath)
    End Function

    Protected Overrides Function TransferICStock() As Boolean
        Dim sPath As String = ""

        Return CurrentTransfer.TranData(sPath)
    End Function
    Protected Overrides Function TransferICBussType() As Boolean
        Dim sPath As String = ""

        Return CurrentTransfer.TranData(sPath)
    End Function
    '进销存期初stockQC

    Protected Overrides Function TransferICBal() As Boolean
        Dim sPath As String = ""

        Return CurrentTransfer.TranData(sPath)
    End Function

    Protected Overrides Function TransferICList() As Boolean
        ''采购单：普通财务账套不需要考虑四个采购，进销存和采购账套所导入的所有数字都放在进销存账套即可 Budget 
        ''参数格式大同小异，一般情况下，凡是期初数值都有采购 、销售、入库、调拨入库、调拨出库id,date(6,8),number,amount、
        Dim sPath As String = ""
        Return CurrentTransfer.TranData(sPath)
    End Function
    Protected Overrides Function TransferIC_Buy() As Boolean
        Dim sPath As String = ""

        Return CurrentTransfer.TranData(sPath)
    End Function

    Protected Overrides Function TransferIC_Sale() As Boolean
        Dim sPath As String = ""
        Return CurrentTransfer.TranData(sPath)

    End Function

    ''' <summary>
    ''' Passes an empty path as well; this source has no wage data.
    ''' </summary>
    Protected Overrides Function TransferWage() As Boolean
        Dim sPath As String = ""

        Return CurrentTransfer.TranData(sPath)
    End Function
    Protected Overrides Function TransferFA_Cate() As Boolean
        Dim sPath As String = ""

        Return CurrentTransfer.TranData(sPath)

    End Function
    ''' <summary>
    ''' Writes one FACard row per FA record, using FACode as both the card number and the code.
    ''' </summary>
    Protected Overrides Function TransferFA_Card() As Boolean
        Dim sPath As String = ""
        Dim Dt As DataTable
        Dt = New DataTable("FACard")
        Dt.Columns.Add("FACate", GetType(String))
        Dt.Columns.Add("FACardNO", GetType(String))
        Dt.Columns.Add("FACode", GetType(String))
        Dt.Columns.Add("FAName", GetType(String))
        Dt.Columns.Add("FAModel", GetType(String))
        Dt.Columns.Add("FAUnit", GetType(String))
        Dt.Columns.Add("FAQty", GetType(String))
        Dt.Columns.Add("FADate", GetType(String))
        Dt.Columns.Add("FADeprMethod", GetType(String))
        Dt.Columns.Add("FAYear", GetType(String))
        Dt.Columns.Add("FAOrgValue", GetType(String))
        Dt.Columns.Add("FASumDepr", GetType(String))
        Dt.Columns.Add("FARate", GetType(String))
        Dt.Columns.Add("FX_WUseMonths", GetType(String))
        Dt.Columns.Add("FX_DeprMonths", GetType(String))
        Dt.Columns.Add("FX_AssetValue", GetType(String))
        Dt.Columns.Add("FX_AssetDecPreValueT", GetType(String))
        Dt.Columns.Add("FX_AssetCheckAcct", GetType(String))
        Dt.Columns.Add("FX_DeprSumCheckAcctv", GetType(String))
        Dt.Columns.Add("FX_AMiuValueRead", GetType(String))
        Dim dRow As DataRow
        Dim FAListTemp As List(Of FA) = CType(CurrentRowItem.ExpPara(FAList), List(Of FA))
        For i = 0 To FAListTemp.Count - 1
            dRow = Dt.NewRow()
            dRow("FACate") = ""
            dRow("FACardNO") = FAListTemp(i).FACode
            dRow("FACode") = FAListTemp(i).FACode
            dRow("FAName") = FAListTemp(i).FAName
            dRow("FAModel") = ""
            dRow("FAUnit") = ""
            dRow("FAQty") = "0"
            dRow("FADate") = FAListTemp(i).FADate
            dRow("FADeprMethod") = FAListTemp(i).FADeprMethod
            dRow("FAYear") = FAListTemp(i).FAYear
            dRow("FAOrgValue") = FAListTemp(i).FAOrgValue
            dRow("FASumDepr") = FAListTemp(i).QMLJZJ
            dRow("FARate") = FAListTemp(i).FARate
            dRow("FX_WUseMonths") = FAListTemp(i).FADeprMethod
            dRow("FX_DeprMonths") = "0"
            dRow("FX_AssetValue") = FAListTemp(i).JZ
            dRow("FX_AssetDecPreValueT") = "0"
            ' Only the text before the first space of each account text is kept, so 1602 累计折旧
            ' gives 1602. Text without a space is used whole.
            If FAListTemp(i).FYKM.IndexOf(" ") > -1 Then
                dRow("FX_AssetCheckAcct") = Strings.Split(FAListTemp(i).FYKM, " ")(0)
            Else
                dRow("FX_AssetCheckAcct") = FAListTemp(i).FYKM
            End If

            If FAListTemp(i).ZJKM.IndexOf(" ") > -1 Then
                dRow("FX_DeprSumCheckAcctv") = Strings.Split(FAListTemp(i).ZJKM, " ")(0)
            Else
                dRow("FX_DeprSumCheckAcctv") = FAListTemp(i).ZJKM
            End If

            dRow("FX_AMiuValueRead") = ""
            Dt.Rows.Add(dRow)
        Next


        sPath = System.IO.Path.GetTempFileName
        Dt.WriteXml(sPath, XmlWriteMode.WriteSchema)

        CurrentTransfer.TranData(sPath)
        Dt.Clear()
        Return True

    End Function
    ''' <summary>
    ''' Writes one depreciation row per FA record, with FAPeriod taken from the period in the
    ''' fixed-asset sheet name.
    ''' </summary>
    Protected Overrides Function TransferFA_Depreciation() As Boolean
        Dim sPath As String = ""
        Dim Dt As DataTable
        Dt = New DataTable("FADepreciation")
        Dt.Columns.Add("FAPeriod", GetType(String))
        Dt.Columns.Add("FADate", GetType(String))
        Dt.Columns.Add("FACardNo", GetType(String))
        Dt.Columns.Add("FABegOrgValue", GetType(String))
        Dt.Columns.Add("FACurRate", GetType(String))
        Dt.Columns.Add("FACurDepr", GetType(String))
        Dt.Columns.Add("FAGroup", GetType(String))
        Dt.Columns.Add("FAGroupNum", GetType(String))
        Dim dRow As DataRow
        Dim FAListTemp As List(Of FA) = CType(CurrentRowItem.ExpPara(FAList), List(Of FA))
        For i = 0 To FAListTemp.Count - 1
            dRow = Dt.NewRow()
            dRow("FAPeriod") = FAListTemp(i).IntPeriod
            dRow("FADate") = FAListTemp(i).FADate
            dRow("FACardNo") = FAListTemp(i).FACode
            dRow("FABegOrgValue") = FAListTemp(i).FAOrgValue
            dRow("FACurRate") = FAListTemp(i).FARate
            dRow("FACurDepr") = FAListTemp(i).MonthZJ
            dRow("FAGroup") = ""
            dRow("FAGroupNum") = ""
            Dt.Rows.Add(dRow)
        Next



        sPath = System.IO.Path.GetTempFileName
        Dt.WriteXml(sPath, XmlWriteMode.WriteSchema)

        CurrentTransfer.TranData(sPath)
        Dt.Clear()
        Return True

    End Function
    ''' <summary>
    ''' One voucher line. AddVchRow creates it, UpdateVchRow completes Person1 and Person2, and
    ''' TransferVoucher exports it. As a structure it is copied on every list read, which is why
    ''' updates are written back by index.
    ''' </summary>
    Structure Vch
        Dim VchNO As String
        Dim VchDate As String
        Dim AttachCount As Integer
        Dim Summary As String
        Dim AcctCode As String
        Dim AcctName As String
        Dim Debit As Double
        Dim Credit As Double
        Dim ProjName1 As String
        Dim ProjCode1 As String
        Dim ProjName2 As String
        Dim ProjCode2 As String
        Dim ProjName3 As String
        Dim ProjCode3 As String
        Dim ProjName4 As String
        Dim ProjCode4 As String
        Dim ProjName5 As String
        Dim ProjCode5 As String
        Dim ProjName6 As String
        Dim ProjCode6 As String
        Dim Num As Double
        Dim Unit As String
        Dim Price As Double
        Dim ForCode As String
        Dim ForAmount As Double
        Dim Exchange As Double
        Dim Person1 As String
        Dim Person2 As String

    End Structure
    ''' <summary>
    ''' One balance line: a base account plus up to six auxiliary item codes. AddBalRow fills the
    ''' amounts, the foreign and quantity readers overwrite their own fields on the matching entry,
    ''' and TransferBalance exports it.
    ''' </summary>
    Structure Balance
        Dim IntPeriod As Integer
        Dim AcctCode As String
        Dim AcctName As String
        Dim kmmc As String
        Dim ProjTypeCode1 As String
        Dim ProjCode1 As String
        Dim ProjName1 As String
        Dim ProjTypeCode2 As String
        Dim ProjCode2 As String
        Dim ProjName2 As String
        Dim ProjTypeCode3 As String
        Dim ProjCode3 As String
        Dim ProjName3 As String
        Dim ProjTypeCode4 As String
        Dim ProjCode4 As String
        Dim ProjName4 As String
        Dim ProjTypeCode5 As String
        Dim ProjCode5 As String
        Dim ProjName5 As String
        Dim ProjTypeCode6 As String
        Dim ProjCode6 As String
        Dim ProjName6 As String
        Dim B_D As Double
        Dim B_C As Double
        Dim D As Double
        Dim C As Double
        Dim E_D As Double
        Dim E_C As Double
        Dim Y_D As Double
        Dim Y_C As Double
        Dim B_WB_D As Double
        Dim B_WB_C As Double
        Dim B_Num As Double
        Dim FX_Acct_SFSLHS As Integer
        Dim FX_Acct_SLHSDW As String
        Dim FX_Acct_SFQMTH As Integer
        Dim FX_Acct_WBBZ As String
        Dim WB_D As Double
        Dim WB_C As Double
        Dim FX_BAL_LJJF As Double
        Dim FX_BAL_LJDF As Double
        Dim FX_BAL_WBLJJF As Double
        Dim FX_BAL_WBLJDF As Double
        Dim FX_BAL_SLLJJF As Double
        Dim FX_BAL_SLLJDF As Double
        ''' <summary>
        ''' The constructor records the AcctFrom value. The readers here use the parameterless form,
        ''' which leaves AcctFrom at iBal, value 0.
        ''' </summary>
        Sub New(ByVal _v As AcctFrom)
            Me._AcctFrom = _v
        End Sub
        Private _AcctFrom As AcctFrom
        ReadOnly Property AcctFrom As AcctFrom
            Get
                Return _AcctFrom
            End Get
        End Property
    End Structure
    Enum AcctFrom
        iBal = 0
        iVch = 1
        iQty = 2
        iWB = 3
    End Enum
    ''' <summary>
    ''' One fixed-asset row from AddFA. IntPeriod comes from the sheet name and every other field
    ''' from a fixed column.
    ''' </summary>
    Structure FA
        Dim IntPeriod As Integer
        Dim FACode As String
        Dim FAName As String
        Dim FADate As String
        Dim FAOrgValue As Double
        Dim FAYear As Integer
        Dim FADeprMethod As String
        Dim FARate As Double
        Dim QCLJZJ As Double
        Dim JZ As Double
        Dim MonthZJ As Double
        Dim QMLJZJ As Double
        Dim FYKM As String
        Dim ZJKM As String
        Dim RLDate As String
    End Structure
    ''' <summary>
    ''' One account-list entry. fzhs holds the raw /-separated auxiliary types and listcode the
    ''' split list; wb, sldw and isth come from the optional 外币, 数量 and 是否调汇 columns.
    ''' </summary>
    Structure Account
        Dim AcctCode As String
        Dim AcctName As String
        Dim AcctDC As String
        Dim AcctLB As String
        Dim fzhs As String
        Dim wb As String
        Dim sldw As String
        Dim listcode As List(Of String)
        Dim isth As Boolean
    End Structure
    ''' <summary>
    ''' Used only as the element type of the ForeigncurrencyList that GetAccounts creates and
    ''' nothing here fills.
    ''' </summary>
    Structure Foreigncurrency
        Dim IntPeriod As Integer
        Dim KMDM As String
        Dim KMMC As String
        Dim BZ As String
        Dim QCJFYB As Double
        Dim QCJFBWB As Double
        Dim QCDFYB As Double
        Dim QCDFBWB As Double
        Dim BQJFYB As Double
        Dim BQJFBWB As Double
        Dim BQDFYB As Double
        Dim BQDFBWB As Double
        Dim BNJFYBLJ As Double
        Dim BNJFBWBLJ As Double
        Dim BNDFYBLJ As Double
        Dim BNDFBNWLJ As Double
        Dim QMJFYB As Double
        Dim QMJFBWB As Double
        Dim QMDFYB As Double
        Dim QMDFBWB As Double
    End Structure
    ''' <summary>
    ''' Used only as the element type of the QtyBalList that GetAccounts creates; quantity figures
    ''' go into Balance instead.
    ''' </summary>
    Structure QtyBal
        Dim IntPeriod As Integer
        Dim KMDM As String
        Dim KMMC As String
        Dim JLDW As String
        Dim QCSL As Double
        Dim QCDJ As Double
        Dim QCJF As Double
        Dim QCDF As Double
        Dim BQRKSL As Double
        Dim BQRKJE As Double
        Dim BQCKSL As Double
        Dim BQCKJE As Double
        Dim BNRKSL As Double
        Dim BNRKJE As Double
        Dim BNCKSL As Double
        Dim BNCKJE As Double
        Dim QMSL As Double
        Dim QMDJ As Double
        Dim QMJF As Double
        Dim QMDF As Double

    End Structure
    ''' <summary>
    ''' Keys under which GetAccounts stores each row item's lists in ExpPara; the readers and
    ''' Transfer methods fetch the lists by the same keys.
    ''' </summary>
    Private Const VchList = "VchList"
    Private Const BalList = "BalList"
    Private Const FAList = "FAList"
    Private Const TotalAccountCode = "TotalAccountCode"
    Private Const AccountList = "AccountList"
    Private Const ForeigncurrencyList = "ForeigncurrencyList"
    Private Const QtyBalList = "QtyBalList"
    ''' <summary>
    ''' Maps auxiliary type text to item code, and item code to item name. AddAccountRow creates the
    ''' type keys, and AddBalRow and UpdateVchRow add or overwrite items only under types already
    ''' present. TransferProject and TransferProjectType export the map, and this class never clears
    ''' it.
    ''' </summary>
    Private dicHS As Dictionary(Of String, Dictionary(Of String, String)) = New Dictionary(Of String, Dictionary(Of String, String))
End Class
