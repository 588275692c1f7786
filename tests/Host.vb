Imports Microsoft.Win32
Imports Mono.Data.Sqlite
Imports Std

''' <summary>What the tests share: the shipped data, made into files, and the host's calls.</summary>
Module Host
    Public ReadOnly DataDir As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    ''' <summary>A new empty folder for one test's files.</summary>
    Public Function NewFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "LibKD.Tests." & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function

    ''' <summary>Runs the shipped script into a new SQLite file, then Changes, if any, on it.</summary>
    Public Function MakeDataFile(ByVal Path As String, Optional ByVal Changes As String = "") As String
        Using Conn As New SqliteConnection("Data Source=" & Path)
            Conn.Open()
            Using Cmd As New SqliteCommand(IO.File.ReadAllText(IO.Path.Combine(DataDir, "kingdee.sql")) & Changes, Conn)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
        Return Path
    End Function

    ''' <summary>A KdAisMng.KAM in Folder whose account set 001 is the data file DataFile.</summary>
    Public Function MakeKam(ByVal Folder As String, ByVal DataFile As String) As String
        Dim Kam As String = MakeDataFile(IO.Path.Combine(Folder, "KdAisMng.KAM"))
        Using Conn As New SqliteConnection("Data Source=" & Kam)
            Conn.Open()
            Using Cmd As New SqliteCommand("UPDATE SysAisMngr SET FFullPath = @Path WHERE FAisNo = '001'", Conn)
                Cmd.Parameters.AddWithValue("@Path", DataFile)
                Cmd.ExecuteNonQuery()
            End Using
        End Using
        Return Kam
    End Function

    ''' <summary>Init as the host makes it, then the account sets of DataBase.</summary>
    Public Function Accounts(ByVal Collector As LibTbCollect, ByVal DataBase As String) As List(Of FinRowItem)
        Collector.Init(New InitParameter)
        Collector.CurrentMainConfig.ConnectParamter.DataBase = DataBase
        Return Collector.Accounts()
    End Function

    ''' <summary>One column of a table, as text: "a,b,c" (Null as "").</summary>
    Public Function Values(ByVal Table As DataTable, ByVal Column As String) As String
        Return String.Join(",", Table.Rows.Cast(Of DataRow).Select(Function(R) If(IsDBNull(R(Column)), "", CStr(R(Column)))))
    End Function

    ''' <summary>Writes a key of HKLM with its values into Mono's registry.</summary>
    Public Sub WriteKey(ByVal SubKey As String, ParamArray ByVal NamesAndValues() As String)
        Using Key As RegistryKey = Registry.LocalMachine.CreateSubKey(SubKey)
            For I As Integer = 0 To NamesAndValues.Length - 1 Step 2
                Key.SetValue(NamesAndValues(I), NamesAndValues(I + 1))
            Next
        End Using
    End Sub

    Public Sub RemoveKey(ByVal SubKey As String)
        Registry.LocalMachine.DeleteSubKeyTree(SubKey, False)
    End Sub
End Module
