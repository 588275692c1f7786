' Stands in for the host program's framework (namespace Std): the collector base classes, the
' objects the host hands them, and the host's calls (Init, Search, Auto, Accounts, Collect) that the
' example and the tests make in the host's place.
Imports System.Globalization
Imports Core
Imports Core.Enums

Namespace Std
    Public Class SearchParameter
        Public Property Name As String
        Public Property Parameter As String
        Public Sub New(ByVal Name As String, ByVal Parameter As String)
            Me.Name = Name
            Me.Parameter = Parameter
        End Sub
    End Class

    Public Class SearchFilter
        Public Property Name As String
        ''' <summary>';'-separated file patterns, such as "*.AIS;*.AIY".</summary>
        Public Property Filter As String
        Public Property MultiSelect As Boolean
        Public Sub New(ByVal Name As String, ByVal Filter As String, ByVal MultiSelect As Boolean)
            Me.Name = Name
            Me.Filter = Filter
            Me.MultiSelect = MultiSelect
        End Sub
    End Class

    ''' <summary>A table that the step with this code reads; an empty name needs nothing.</summary>
    Public Class Checker
        Public Property Code As Integer
        Public Property TableName As String
        Public Sub New(ByVal Code As Integer, ByVal TableName As String)
            Me.Code = Code
            Me.TableName = TableName
        End Sub
    End Class

    Public Class ConnectParameter
        Public Property User As String = ""
        Public Property Password As String = ""
        Public Property Server As String = ""
        ''' <summary>The data file, or the files chosen, separated by ';'.</summary>
        Public Property DataBase As String = ""
        Public ReadOnly Property SearchFilters As New List(Of SearchFilter)
    End Class

    Public Class CheckService
        Public ReadOnly Property GLChecker As New List(Of Checker)
        Public ReadOnly Property ICChecker As New List(Of Checker)
        Public ReadOnly Property FAChecker As New List(Of Checker)
        Public ReadOnly Property WageChecker As New List(Of Checker)
    End Class

    Public Class MainConfig
        Public Property DataBaseType As DbCate
        Public ReadOnly Property ConnectParamter As New ConnectParameter
        Public ReadOnly Property CheckService As New CheckService
        Public Property MainConn As DataProvider
    End Class

    Public Class InitParameter
        Public Property DriverPathAccess As String = ""
    End Class

    ''' <summary>One account set (a company and year) that the host collects.</summary>
    Public Class FinRowItem
        Public Property Code As String = ""
        Public Property Name As String = ""
        Public Property CompanyName As String = ""
        Public Property ItemConn As DataProvider
        Public ReadOnly Property ExpPara As New Dictionary(Of String, Object)
        Public Property Year As Integer
        Public Property BegPeriod As Integer
        Public Property EndPeriod As Integer
        Public Property YearEnd As Integer
        Public Property AcctInfo_UseYear As Integer
        Public Property AcctInfo_UseMonth As Integer
        Public Property AcctInfo_CurrentYear As Integer
        Public Property AcctInfo_CurrentMonth As Integer
    End Class

    Public Class LibTbCollect
        Public Property CurrentMainConfig As New MainConfig
        Public Property CurrentInitParameter As New InitParameter
        Public Property CurrentSearchResult As SearchParameter

        Protected Overridable Sub Initial()
        End Sub

        Protected Overridable Function AutoGet() As Boolean
            Return False
        End Function

        Protected Overridable Function InstallResults() As List(Of SearchParameter)
            Return Nothing
        End Function

        Protected Overridable Function GetAccounts() As List(Of FinRowItem)
            Return Nothing
        End Function

        Public Sub Init(ByVal Parameter As InitParameter)
            Me.CurrentInitParameter = Parameter
            Me.Initial()
        End Sub

        ''' <summary>The installs found; Nothing counts as none.</summary>
        Public Function Search() As List(Of SearchParameter)
            Return If(Me.InstallResults(), New List(Of SearchParameter))
        End Function

        ''' <summary>Takes an install that Search found as the source.</summary>
        Public Function Auto(ByVal Result As SearchParameter) As Boolean
            Me.CurrentSearchResult = Result
            Return Me.AutoGet()
        End Function

        ''' <summary>The account sets of ConnectParamter.DataBase; Nothing counts as none.</summary>
        Public Function Accounts() As List(Of FinRowItem)
            Me.CurrentMainConfig.MainConn = ConnectService.Instance.CreateProvider(Me.CurrentMainConfig.DataBaseType, Me.CurrentMainConfig.ConnectParamter.DataBase, "")
            Return If(Me.GetAccounts(), New List(Of FinRowItem))
        End Function
    End Class

    ''' <summary>The step that is running; the table that its TranData hands on is kept for the host.</summary>
    Public Class TransferStep
        Public ReadOnly Property Name As String
        Public Property Data As DataTable
        Private ReadOnly Owner As LibFinCollect

        Public Sub New(ByVal Name As String, ByVal Owner As LibFinCollect)
            Me.Name = Name
            Me.Owner = Owner
        End Sub

        ''' <summary>
        ''' "" hands on nothing; the path of an existing file is read as a table written with its
        ''' schema; any other text is SQL, run on the row item's ItemConn, else on MainConn.
        ''' </summary>
        Public Function TranData(ByVal Text As String) As Boolean
            If Text = "" Then Return True
            If IO.File.Exists(Text) Then
                Dim Table As New DataTable
                Table.ReadXml(Text)
                Return Me.TranData(Table)
            End If
            Owner.RowSource.CommandText = Text
            Return Me.TranData(Owner.RowSource.GetDataTable())
        End Function

        Public Function TranData(ByVal Table As DataTable) As Boolean
            Me.Data = Table
            Return True
        End Function
    End Class

    Public Class LibFinCollect
        Inherits LibTbCollect

        Public Property CurrentRowItem As FinRowItem
        Public Property CurrentTransfer As TransferStep
        ''' <summary>The steps that the last Collect skipped, since a table that they read is missing.</summary>
        Public ReadOnly Property SkippedSteps As New List(Of String)

        ''' <summary>Where the row item's data is: its ItemConn, else MainConn.</summary>
        Friend ReadOnly Property RowSource As DataProvider
            Get
                Return If(Me.CurrentRowItem.ItemConn, Me.CurrentMainConfig.MainConn)
            End Get
        End Property

        Protected Overridable Sub CustomizeDataRow(ByRef Item As FinRowItem)
        End Sub

        Protected Overridable Function GetCompanyName() As String
            Return ""
        End Function

        Protected Overridable Function GetYears() As List(Of Integer)
            Return Nothing
        End Function

        Protected Overridable Function GetPeriods() As List(Of Integer)
            Return Nothing
        End Function

        ''' <summary>
        ''' Collects one account set: the year and periods not given are the last year and the first
        ''' and last periods that the collector offers. Each step runs in order with CurrentTransfer
        ''' set to it, unless a checker of its code names a table that the source lacks, and each
        ''' table handed on comes back under the step's name.
        ''' </summary>
        Public Function Collect(ByVal Item As FinRowItem, Optional ByVal Year As Integer = 0, Optional ByVal BegPeriod As Integer = 0, Optional ByVal EndPeriod As Integer = 0) As DataSet
            Me.CurrentRowItem = Item
            Me.CustomizeDataRow(Item)
            If Item.CompanyName = "" Then Item.CompanyName = Me.GetCompanyName()
            Dim Years As List(Of Integer) = Me.GetYears()
            If Year > 0 Then
                Item.Year = Year
            ElseIf Years IsNot Nothing AndAlso Years.Count > 0 Then
                Item.Year = Years(Years.Count - 1)
            End If
            Dim Periods As List(Of Integer) = Me.GetPeriods()
            Dim HasPeriods As Boolean = Periods IsNot Nothing AndAlso Periods.Count > 0
            Item.BegPeriod = If(BegPeriod > 0, BegPeriod, If(HasPeriods, Periods(0), Item.BegPeriod))
            Item.EndPeriod = If(EndPeriod > 0, EndPeriod, If(HasPeriods, Periods(Periods.Count - 1), Item.EndPeriod))

            Dim Names() As String = {"Define", "Period", "Project", "ProjectType", "Account", "Balance", "BalanceFull", "Voucher", "ICCate", "ICType", "ICItem", "ICStock", "ICBussType", "ICBal", "ICList", "IC_Buy", "IC_Sale", "Wage", "FA_Cate", "FA_Card", "FA_Depreciation"}
            Dim Codes() As Integer = {0, 101, 108, 109, 104, 105, 110, 106, 201, 202, 203, 205, 204, 206, 207, 209, 210, 301, 401, 404, 406}
            Dim Runs() As Func(Of Boolean) = {AddressOf TransferDefine, AddressOf TransferPeriod, AddressOf TransferProject, AddressOf TransferProjectType, AddressOf TransferAccount, AddressOf TransferBalance, AddressOf TransferBalanceFull, AddressOf TransferVoucher, AddressOf TransferICCate, AddressOf TransferICType, AddressOf TransferICItem, AddressOf TransferICStock, AddressOf TransferICBussType, AddressOf TransferICBal, AddressOf TransferICList, AddressOf TransferIC_Buy, AddressOf TransferIC_Sale, AddressOf TransferWage, AddressOf TransferFA_Cate, AddressOf TransferFA_Card, AddressOf TransferFA_Depreciation}
            Dim Service As CheckService = Me.CurrentMainConfig.CheckService
            Dim Checkers As List(Of Checker) = Service.GLChecker.Concat(Service.ICChecker).Concat(Service.FAChecker).Concat(Service.WageChecker).Where(Function(C) C.TableName <> "").ToList()
            Dim Tables As List(Of String) = Nothing
            If Checkers.Count > 0 Then
                Tables = SQLOperator.GetTables(Me.RowSource, "").Rows.Cast(Of DataRow).Select(Function(R) CStr(R("TABLE_NAME")).ToUpperInvariant()).ToList()
            End If

            Dim Result As New DataSet
            Me.SkippedSteps.Clear()
            For I As Integer = 0 To Names.Length - 1
                Dim Code As Integer = Codes(I)
                If Checkers.Any(Function(C) C.Code = Code AndAlso Not Tables.Contains(C.TableName.ToUpperInvariant())) Then
                    Me.SkippedSteps.Add(Names(I))
                    Continue For
                End If
                Me.CurrentTransfer = New TransferStep(Names(I), Me)
                Runs(I)()
                If Me.CurrentTransfer.Data IsNot Nothing Then
                    Me.CurrentTransfer.Data.TableName = Names(I)
                    Result.Tables.Add(Me.CurrentTransfer.Data)
                End If
            Next
            Return Result
        End Function

        ''' <summary>A one-row table that defines the account set being collected.</summary>
        Protected Function GetDefineData() As DataTable
            Dim Table As New DataTable("Define")
            For Each Name As String In {"AcctCode", "AcctName", "CompanyName", "AcctPath", "Year", "BegPeriod", "EndPeriod"}
                Table.Columns.Add(Name)
            Next
            With Me.CurrentRowItem
                Table.Rows.Add(.Code, .Name, .CompanyName, Me.CurrentMainConfig.ConnectParamter.DataBase, .Year, .BegPeriod, .EndPeriod)
            End With
            Return Table
        End Function

        ''' <summary>
        ''' A SELECT without FROM that gives IntPeriod, StartPeriod and EndPeriod of the periods 1 to 12
        ''' of the row item's year: natural months, or for account periods of Days days, periods that
        ''' end on day Days of their month (its last day when shorter), each starting the day after
        ''' the one before it ends.
        ''' </summary>
        Protected Function GetPeriodSQL(ByVal PeriodType As ePeriodType, ByVal Days As Integer) As String
            Dim Year As Integer = Me.CurrentRowItem.Year
            Dim ByMonth As Boolean = PeriodType = ePeriodType.iAll OrElse Days <= 0
            Dim Parts As New List(Of String)
            For Period As Integer = 1 To 12
                Dim Month As New Date(Year, Period, 1)
                Dim StartDate As Date = If(ByMonth, Month, PeriodEnd(Month.AddMonths(-1), Days).AddDays(1))
                Dim EndDate As Date = If(ByMonth, Month.AddMonths(1).AddDays(-1), PeriodEnd(Month, Days))
                Parts.Add("SELECT " & Period & Me.AppendColName("IntPeriod") &
                          ",'" & StartDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'" & Me.AppendColName("StartPeriod") &
                          ",'" & EndDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'" & Me.AppendColName("EndPeriod"))
            Next
            Return String.Join(vbCrLf & " UNION ALL ", Parts)
        End Function

        Private Shared Function PeriodEnd(ByVal Month As Date, ByVal Days As Integer) As Date
            Return Month.AddDays(Math.Min(Days, Date.DaysInMonth(Month.Year, Month.Month)) - 1)
        End Function

        Protected Function AppendColName(ByVal Name As String) As String
            Return " AS [" & Name & "]"
        End Function

        Protected Overridable Function TransferDefine() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferPeriod() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferProject() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferProjectType() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferAccount() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferBalance() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferBalanceFull() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferVoucher() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferICCate() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferICType() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferICItem() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferICStock() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferICBussType() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferICBal() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferICList() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferIC_Buy() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferIC_Sale() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferWage() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferFA_Cate() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferFA_Card() As Boolean
            Return True
        End Function
        Protected Overridable Function TransferFA_Depreciation() As Boolean
            Return True
        End Function
    End Class
End Namespace
