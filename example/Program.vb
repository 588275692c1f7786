' The example host: does the host program's part of driving one LibKD collector, through the host
' calls of stubs/ (Init, Search, Auto, Accounts, Collect), and prints what comes back.
Imports Std

Module Program
    Function Main(ByVal Args() As String) As Integer
        ' The collectors are the public, non-abstract types in the assembly that holds LibKD.K3Std
        ' and derive from LibTbCollect, and the first argument must equal one's Name.
        Dim Collectors As List(Of Type) = GetType(LibKD.K3Std).Assembly.GetTypes().Where(Function(T) T.IsPublic AndAlso Not T.IsAbstract AndAlso GetType(LibTbCollect).IsAssignableFrom(T)).ToList()
        Dim Chosen As Type = If(Args.Length > 0, Collectors.FirstOrDefault(Function(T) T.Name = Args(0)), Nothing)
        If Chosen Is Nothing Then
            Console.Error.WriteLine("Usage: Collect.exe <Collector> [file or folder ...] [--year N] [--periods B-E]")
            Console.Error.WriteLine("Collectors: " & String.Join(", ", Collectors.Select(Function(T) T.Name)))
            ' Exit codes: 2 for usage, 1 for an exception caught below, 0 otherwise.
            Return 2
        End If
        ' Each of these stays 0 when its option is absent, and Collect takes 0 as not given.
        Dim Year, BegPeriod, EndPeriod As Integer
        Dim Inputs As New List(Of String)
        For I As Integer = 1 To Args.Length - 1
            If Args(I) = "--year" Then
                I += 1
                Year = CInt(Args(I))
            ElseIf Args(I) = "--periods" Then
                I += 1
                ' For example, "--periods 3-5" gives BegPeriod 3 and EndPeriod 5.
                BegPeriod = CInt(Args(I).Split("-"c)(0))
                EndPeriod = CInt(Args(I).Split("-"c)(1))
            Else
                Inputs.Add(Args(I))
            End If
        Next

        Dim Collector As LibTbCollect = CType(Activator.CreateInstance(Chosen), LibTbCollect)
        Try
            ' Init has to run before Search; the driver path is the program's own folder.
            Collector.Init(New InitParameter With {.DriverPathAccess = AppDomain.CurrentDomain.BaseDirectory})
            Dim Installs As List(Of SearchParameter) = Collector.Search()
            For Each Install As SearchParameter In Installs
                Console.WriteLine("Install: " & Install.Name & vbTab & Install.Parameter)
            Next
            ' A folder stands for its files that match the collector's search filters, in name order.
            Dim Patterns As List(Of String) = Collector.CurrentMainConfig.ConnectParamter.SearchFilters.SelectMany(Function(F) F.Filter.ToUpperInvariant().Split(";"c)).ToList()
            Dim Files As New List(Of String)
            For Each Input As String In Inputs
                If IO.Directory.Exists(Input) Then
                    ' Patterns and file names are both upper-cased, so "*.AIS" also matches
                    ' "a.ais" when Like compares them.
                    Files.AddRange(IO.Directory.GetFiles(Input).OrderBy(Function(F) F, StringComparer.Ordinal).Where(Function(F) Patterns.Any(Function(P) IO.Path.GetFileName(F).ToUpperInvariant() Like P)))
                Else
                    Files.Add(Input)
                End If
            Next
            ' Files given on the command line win, and Auto on the first install runs only when
            ' there are none.
            If Files.Count > 0 Then
                ' Distinct drops repeated paths but keeps their first order.
                Collector.CurrentMainConfig.ConnectParamter.DataBase = String.Join(";", Files.Distinct())
            ElseIf Installs.Count = 0 OrElse Not Collector.Auto(Installs(0)) Then
                Console.WriteLine("Nothing to collect.")
                Return 0
            End If

            ' Accounts builds MainConn from DataBase, so it must come after DataBase is set or
            ' Auto has run.
            Dim Items As List(Of FinRowItem) = Collector.Accounts()
            For Each Item As FinRowItem In Items
                Console.WriteLine("Account set: " & Item.Code & vbTab & Item.Name)
            Next
            Dim FinCollector As LibFinCollect = TryCast(Collector, LibFinCollect)
            ' A collector that is no LibFinCollect stops after listing its account sets.
            If FinCollector Is Nothing Then Return 0
            For Each Item As FinRowItem In Items
                Dim Result As DataSet = FinCollector.Collect(Item, Year, BegPeriod, EndPeriod)
                ' Collect has filled in Item's year and periods, so this prints the values it
                ' chose.
                Console.WriteLine("== " & Item.CompanyName & " " & Item.Year & ", periods " & Item.BegPeriod & "-" & Item.EndPeriod)
                For Each Table As DataTable In Result.Tables
                    Console.WriteLine("[" & Table.TableName & "]")
                    Console.WriteLine(String.Join(vbTab, Table.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName)))
                    For Each Row As DataRow In Table.Rows
                        Console.WriteLine(String.Join(vbTab, Row.ItemArray))
                    Next
                Next
                ' Collect clears SkippedSteps, so this lists only the steps skipped for this
                ' account set.
                Console.WriteLine("Skipped: " & String.Join(", ", FinCollector.SkippedSteps))
            Next
            Return 0
        Catch Ex As Exception
            Console.Error.WriteLine("Error: " & Ex.Message)
            Return 1
        End Try
    End Function
End Module
