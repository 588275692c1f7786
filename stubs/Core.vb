' Stands in for the host program's framework (namespaces Core, Core.Enums and Extend): only the
' members that LibKD's collectors call, with the behaviour their callers expect.
Imports Microsoft.Win32

Namespace Core
    Public Module Common
        ''' <summary>
        ''' Nothing, DBNull or text that is no number gives DefaultValue when one is passed, else ""
        ''' for iString and 0 for the numbers. iString gives the value's text, iInteger an Integer and
        ''' iCurrency a Double.
        ''' </summary>
        Public Function FormatValue(ByVal Value As Object, Optional ByVal Format As Enums.iDataFormat = Enums.iDataFormat.iString, Optional ByVal DefaultValue As Object = Nothing) As Object
            Dim IsEmpty As Boolean = Value Is Nothing OrElse IsDBNull(Value)
            If Format = Enums.iDataFormat.iString Then
                If Not IsEmpty Then Return CStr(Value)
                Return If(DefaultValue, "")
            End If
            If IsEmpty OrElse Not IsNumeric(Value) Then Return If(DefaultValue, 0)
            If Format = Enums.iDataFormat.iCurrency Then Return CDbl(Value)
            Return CInt(Value)
        End Function

        Public Function CheckEmpty(ByVal Table As DataTable) As Boolean
            Return Table Is Nothing OrElse Table.Rows.Count = 0
        End Function
    End Module

    Public NotInheritable Class RegistryHelper
        ''' <summary>The named value of the key, or Nothing when the key or the value is absent.</summary>
        Public Shared Function GetValue(ByVal Root As RegistryKey, ByVal SubKey As String, ByVal Name As String) As Object
            Using Key As RegistryKey = Root.OpenSubKey(SubKey)
                If Key Is Nothing Then Return Nothing
                Return Key.GetValue(Name)
            End Using
        End Function

        ''' <summary>The names of the key's subkeys, or an empty array when the key is absent.</summary>
        Public Shared Function EnumKeys(ByVal Root As RegistryKey, ByVal SubKey As String) As String()
            Using Key As RegistryKey = Root.OpenSubKey(SubKey)
                If Key Is Nothing Then Return New String() {}
                Return Key.GetSubKeyNames()
            End Using
        End Function
    End Class
End Namespace

Namespace Core.Enums
    Public Enum iDataFormat
        iString = 0
        [String] = 0
        iInteger = 1
        Int = 1
        iCurrency = 2
    End Enum

    Public Enum ePeriodType
        iAll = 0
        Account = 1
    End Enum
End Namespace

Namespace Extend
    Public NotInheritable Class FileOperator
        ''' <summary>The file name without folder and extension; Windows folders count as folders.</summary>
        Public Shared Function GetFileNameWOExt(ByVal Path As String) As String
            Return IO.Path.GetFileNameWithoutExtension(Path.Replace("\"c, "/"c))
        End Function
    End Class
End Namespace
