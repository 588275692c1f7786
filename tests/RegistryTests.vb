Imports LibKD
Imports Std

''' <summary>The jobs that read the registry: each test writes its keys into Mono's registry, and they go again after it.</summary>
Public Class RegistryTests
    Implements IDisposable

    ''' <summary>
    ''' These are test-only entries in the native and the Wow6432Node uninstall lists under HKLM,
    ''' while KisKey is the product's own key.
    ''' </summary>
    Private Const Native As String = "Software\Microsoft\Windows\CurrentVersion\Uninstall\LibKDTest"
    Private Const Wow As String = "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall\LibKDTest"
    Private Const KisKey As String = "SOFTWARE\Kingdee\KDKIS_BZB"

    ''' <summary>
    ''' xUnit creates a new instance for each test and disposes it afterwards, so every key a test
    ''' wrote is gone before the next test; DeleteSubKeyTree with False ignores keys that were never
    ''' written.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Key As String In {KisKey, Native, Wow}
            RemoveKey(Key)
        Next
    End Sub

    ''' <summary>The installs that the collector's Search finds, as "name|parameter;…".</summary>
    Private Shared Function Found(ByVal Collector As LibTbCollect) As String
        ' Search needs Init first.
        Collector.Init(New InitParameter)
        Return String.Join(";", Collector.Search().Select(Function(S) S.Name & "|" & S.Parameter))
    End Function

    <Fact>
    Public Sub KisStdACC_ReadsItsOwnKeyBeforeTheUninstallLists()
        WriteKey(Native, "DisplayName", "金蝶KIS标准版 V10.0", "DisplayVersion", "V10.0")
        WriteKey(KisKey, "DisplayName", "金蝶KIS标准版", "Version", "9.1", "Path", "/opt/kis")
        ' The product's own key wins over a newer uninstall entry: its Version becomes " V9.1"
        ' after the name, and its Path becomes the parameter.
        Assert.Equal("金蝶KIS标准版 V9.1|/opt/kis", Found(New KisStdACC))
    End Sub

    <Fact>
    Public Sub KisStdACC_FallsBackToTheNativeThenTheWowUninstallList()
        WriteKey(Native, "DisplayName", "金蝶KIS标准版 V10.0", "DisplayVersion", "V10.0")
        WriteKey(Wow, "DisplayName", "金蝶KIS标准版", "DisplayVersion", "9.0")
        ' The native list comes before the Wow list; uninstall entries give no path, so the
        ' parameter is empty, and DisplayVersion "9.0" shows as V9.0.
        Assert.Equal("金蝶KIS标准版 V10.0|", Found(New KisStdACC))
        RemoveKey(Native)
        Assert.Equal("金蝶KIS标准版 V9.0|", Found(New KisStdACC))
        RemoveKey(Wow)
        ' With neither key left, Search finds nothing.
        Assert.Equal("", Found(New KisStdACC))
    End Sub

    <Fact>
    Public Sub KDk3StdSQL_AcceptsOnlyTheExactNameFromTheUninstallLists()
        WriteKey(Native, "DisplayName", "金蝶 K/3 帮助 V12.1", "DisplayVersion", "V12.1")
        ' A name that only contains the product's name, like this help entry, is not taken.
        Assert.Equal("", Found(New KDk3StdSQL))
        WriteKey(Wow, "DisplayName", "金蝶 K/3 V12.1", "DisplayVersion", "V12.1")
        Assert.Equal("金蝶 K/3 V12.1|", Found(New KDk3StdSQL))
    End Sub

    <Fact>
    Public Sub KDk3RISESQL_LooksForWiseBeforeRise()
        WriteKey(Native, "DisplayName", "Kingdee K/3 RISE", "DisplayVersion", "10.3")
        WriteKey(Wow, "DisplayName", "Kingdee K/3 WISE V13.1", "DisplayVersion", "V13.1")
        ' WISE in the Wow list wins over RISE in the native list, so the product order comes
        ' before the list order.
        Assert.Equal("Kingdee K/3 WISE V13.1|", Found(New KDk3RISESQL))
        RemoveKey(Wow)
        ' The RISE entry's name gets its DisplayVersion appended as V10.3.
        Assert.Equal("Kingdee K/3 RISE V10.3|", Found(New KDk3RISESQL))
        RemoveKey(Native)
        Assert.Equal("", Found(New KDk3RISESQL))
    End Sub

    <Fact>
    Public Sub K3Std_Auto_TakesTheSearchResultElseTheKisPath()
        Dim Collector As New K3Std
        Collector.Init(New InitParameter)
        ' With no path given and no KisKey, Auto returns False.
        Assert.False(Collector.Auto(New SearchParameter("KIS", "")))
        Assert.True(Collector.Auto(New SearchParameter("KIS", "/data/kis")))
        ' The KAM path is joined with a backslash on every platform.
        Assert.Equal("/data/kis\KdAisMng.KAM", Collector.CurrentMainConfig.ConnectParamter.DataBase)
        WriteKey(KisKey, "Path", "/opt/kis")
        ' With an empty path, the Path value of KisKey is used instead.
        Assert.True(Collector.Auto(New SearchParameter("KIS", "")))
        Assert.Equal("/opt/kis\KdAisMng.KAM", Collector.CurrentMainConfig.ConnectParamter.DataBase)
    End Sub

    <Fact>
    Public Sub KisStdACC_CollectsTheAccountSetOfItsInstallFolder()
        Dim Folder As String = NewFolder()
        MakeKam(Folder, MakeDataFile(IO.Path.Combine(Folder, "demo.AIS")))
        WriteKey(KisKey, "DisplayName", "金蝶KIS标准版", "Version", "9.1", "Path", Folder)
        Dim Collector As New KisStdACC
        Collector.Init(New InitParameter)
        ' Search finds the install from KisKey, Auto takes its folder, and Accounts then reads the
        ' KAM there.
        Assert.True(Collector.Auto(Collector.Search().Single()))
        Dim Item As FinRowItem = Collector.Accounts().Single()
        Dim Result As DataSet = Collector.Collect(Item)
        Assert.Equal("001 演示账套 演示公司 2020", String.Join(" ", Item.Code, Item.Name, Item.CompanyName, Item.Year))
        Assert.Equal("基本工资,奖金", Values(Result.Tables("Wage"), "ItemName"))
        Assert.Empty(Collector.SkippedSteps)
    End Sub

    <Fact>
    Public Sub Placeholders_FindNothingWithoutAnError()
        ' Neither collector finds or lists anything, and neither throws.
        For Each Collector As LibTbCollect In {New LibKD.Test, New TbTest}
            Assert.Equal("", Found(Collector))
            Assert.Empty(Collector.Accounts())
        Next
    End Sub
End Class
