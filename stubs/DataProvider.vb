' Stands in for the host program's data access (namespace Core) and for the Jet engine behind it.
' Access data files are SQLite files here that hold the Access tables under their Jet names; .xls
' workbooks are read with ExcelDataReader into an in-memory SQLite database, one table a sheet, as
' Jet's Excel driver with HDR=NO and IMEX=1 shows them. The SQL that the collectors write runs as it
' is, but for the few Jet-only parts that JetSQL maps and the Jet functions registered below.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ExcelDataReader
Imports Mono.Data.Sqlite

Namespace Core
    Public Enum DbCate
        Access
        iExcel
    End Enum

    Public Class DataProvider
        Public ReadOnly Property Cate As DbCate
        Public ReadOnly Property DataBase As String
        Public ReadOnly Property Extra As String
        Public Property CommandText As String = ""
        Private Conn As SqliteConnection

        Shared Sub New()
            For Each FunctionType As Type In {GetType(JetChoose), GetType(JetFormat), GetType(JetCStr), GetType(JetLeft)}
                SqliteFunction.RegisterFunction(FunctionType)
            Next
        End Sub

        Friend Sub New(ByVal Cate As DbCate, ByVal DataBase As String, ByVal Extra As String)
            Me.Cate = Cate
            Me.DataBase = DataBase
            Me.Extra = Extra
        End Sub

        ''' <summary>All rows that CommandText selects.</summary>
        Public Function GetDataTable() As DataTable
            Return Me.Fill(Me.CommandText)
        End Function

        Friend Function Fill(ByVal Text As String) As DataTable
            Dim Result As New DataTable
            Using Adapter As New SqliteDataAdapter(Me.Command(Text))
                Adapter.Fill(Result)
            End Using
            Return Result
        End Function

        ''' <summary>The first column of the first row, or Nothing when there is no row.</summary>
        Public Function GetValue() As Object
            Using Cmd As SqliteCommand = Me.Command(Me.CommandText)
                Return Cmd.ExecuteScalar()
            End Using
        End Function

        Friend Function Command(ByVal Text As String) As SqliteCommand
            Return New SqliteCommand(JetSQL(Text), Me.Open())
        End Function

        ''' <summary>
        ''' Opens the file on first use: an Access file read-only, never created; a workbook is loaded
        ''' sheet by sheet. Windows folders are taken as Jet takes them.
        ''' </summary>
        Private Function Open() As SqliteConnection
            If Conn IsNot Nothing Then Return Conn
            Dim Path As String = Me.DataBase.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Me.Cate = DbCate.Access Then
                Conn = New SqliteConnection("Data Source=" & Path & ";Read Only=True;FailIfMissing=True")
                Conn.Open()
            Else
                Dim Book As New SqliteConnection("Data Source=:memory:")
                Book.Open()
                LoadWorkbook(Book, Path)
                Conn = Book
            End If
            Return Conn
        End Function

        ''' <summary>
        ''' Each sheet becomes the table "sheet$" with the columns F1 to Fn; every cell is text, as
        ''' IMEX=1 gives it: numbers in invariant form, dates as yyyy-MM-dd, empty cells Null.
        ''' </summary>
        Private Shared Sub LoadWorkbook(ByVal Book As SqliteConnection, ByVal Path As String)
            Using Stream As IO.FileStream = IO.File.OpenRead(Path), Reader As IExcelDataReader = ExcelReaderFactory.CreateReader(Stream)
                Do
                    Dim Count As Integer = Math.Max(1, Reader.FieldCount)
                    Dim Columns As New List(Of String)
                    Dim Marks As New List(Of String)
                    For I As Integer = 1 To Count
                        Columns.Add("F" & I & " TEXT")
                        Marks.Add("@F" & I)
                    Next
                    Dim Table As String = "[" & Reader.Name.Replace("]", "]]") & "$]"
                    Using Create As New SqliteCommand("CREATE TABLE " & Table & " (" & String.Join(",", Columns) & ")", Book)
                        Create.ExecuteNonQuery()
                    End Using
                    While Reader.Read()
                        Using Insert As New SqliteCommand("INSERT INTO " & Table & " VALUES (" & String.Join(",", Marks) & ")", Book)
                            For I As Integer = 0 To Count - 1
                                Insert.Parameters.AddWithValue("@F" & (I + 1), CellText(If(I < Reader.FieldCount, Reader.GetValue(I), Nothing)))
                            Next
                            Insert.ExecuteNonQuery()
                        End Using
                    End While
                Loop While Reader.NextResult()
            End Using
        End Sub

        Private Shared Function CellText(ByVal Value As Object) As Object
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Date Then Return CDate(Value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            If TypeOf Value Is Double Then Return CDbl(Value).ToString(CultureInfo.InvariantCulture)
            Return Value.ToString()
        End Function

        ''' <summary>
        ''' Maps the Jet-only parts: TOP n goes (every use is a scalar subquery, where SQLite takes the
        ''' first row anyway), and a call of Left is renamed, since SQLite can't parse a call named
        ''' left. IIf, TRUE and FALSE, RIGHT JOIN and nested joins are SQLite's own.
        ''' </summary>
        Friend Shared Function JetSQL(ByVal Text As String) As String
            Text = Regex.Replace(Text, "\btop\s+\d+\s", "", RegexOptions.IgnoreCase)
            Return Regex.Replace(Text, "\bleft\s*\(", "JetLeft(", RegexOptions.IgnoreCase)
        End Function
    End Class

    Public NotInheritable Class ConnectService
        Public Enum UpdateCate
            Database
        End Enum

        Public Shared ReadOnly Property Instance As New ConnectService

        Public Function CreateProvider(ByVal Cate As DbCate, ByVal DataBase As String, ByVal Extra As String) As DataProvider
            Return New DataProvider(Cate, DataBase, Extra)
        End Function

        ''' <summary>The same kind of provider as Source, on another file.</summary>
        Public Function CreateProviderFrom(ByVal Source As DataProvider, ByVal Update As UpdateCate, ByVal Value As String) As DataProvider
            Return New DataProvider(Source.Cate, Value, Source.Extra)
        End Function
    End Class

    Public NotInheritable Class SQLOperator
        ''' <summary>A row a table, in the column TABLE_NAME.</summary>
        Public Shared Function GetTables(ByVal Provider As DataProvider, ByVal TableType As String) As DataTable
            Return Provider.Fill("SELECT name AS TABLE_NAME FROM sqlite_master WHERE type='table' ORDER BY name")
        End Function

        ''' <summary>Whether the table has the column; Jet's names are case-insensitive.</summary>
        Public Shared Function CheckTable(ByVal Provider As DataProvider, ByVal TableName As String, ByVal ColumnName As String) As Boolean
            Using Cmd As SqliteCommand = Provider.Command("SELECT count(*) FROM pragma_table_info(@Table) WHERE name = @Column COLLATE NOCASE")
                Cmd.Parameters.AddWithValue("@Table", TableName)
                Cmd.Parameters.AddWithValue("@Column", ColumnName)
                Return CInt(Cmd.ExecuteScalar()) > 0
            End Using
        End Function
    End Class

    ''' <summary>Choose(index, v1, v2, …): the index-th value, Null when the index is out of range.</summary>
    <SqliteFunction(Name:="Choose", Arguments:=-1, FuncType:=FunctionType.Scalar)>
    Friend Class JetChoose
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal Args() As Object) As Object
            If IsDBNull(Args(0)) Then Return DBNull.Value
            Dim Index As Integer = CInt(Args(0))
            If Index < 1 OrElse Index >= Args.Length Then Return DBNull.Value
            Return Args(Index)
        End Function
    End Class

    ''' <summary>Format(value, pattern) with a .NET number pattern, such as '0'.</summary>
    <SqliteFunction(Name:="Format", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetFormat
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal Args() As Object) As Object
            If IsDBNull(Args(0)) Then Return DBNull.Value
            Return CDbl(Args(0)).ToString(CStr(Args(1)), CultureInfo.InvariantCulture)
        End Function
    End Class

    <SqliteFunction(Name:="CStr", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class JetCStr
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal Args() As Object) As Object
            If IsDBNull(Args(0)) Then Return DBNull.Value
            Return Convert.ToString(Args(0), CultureInfo.InvariantCulture)
        End Function
    End Class

    <SqliteFunction(Name:="JetLeft", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetLeft
        Inherits SqliteFunction
        Public Overrides Function Invoke(ByVal Args() As Object) As Object
            If IsDBNull(Args(0)) Then Return DBNull.Value
            Return Strings.Left(CStr(Args(0)), CInt(Args(1)))
        End Function
    End Class
End Namespace
