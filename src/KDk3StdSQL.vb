' Detects which Kingdee K/3 product is installed by reading HKEY_LOCAL_MACHINE, and returns at
' most one SearchParameter holding the product name, followed by " V" and a version when one is
' found. KDk3RISESQL looks in the uninstall entries for a WISE product and only then for RISE.
' Each time it tries the native Uninstall key before the Wow6432Node one. KDk3StdSQL first reads
' the vendor's own registry key and falls back to the uninstall entries only when none of its
' subkeys match. Each class has its own private SearchRegedit, which passes back a cleaned name
' and version through ByRef arguments.
Imports Core
Imports System
Imports Std
Imports System.Data
Imports Microsoft.Win32

'K/3 WISE产品系列
Public Class KDk3RISESQL
    Inherits KDk3IndSQL


    ''' <summary>
    ''' The search order is WISE native, WISE Wow6432Node, RISE native, RISE Wow6432Node. A later
    ''' step runs only while the list is still empty, so a WISE entry hides any RISE entry.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim lst As New List(Of SearchParameter)
        Dim DisplayName As String, DisplayVersion As String

        ' SearchRegedit writes these only on a match, so they must start empty for the "" tests
        ' below to mean that nothing was found.
        DisplayName = ""
        DisplayVersion = ""

        'Software\Microsoft\Windows\CurrentVersion\Uninstall\KDRS_K/3 RISE_V10.3_SP2

        ' 金蝶K/3RISE产品，找不到K/3WISE就查找K/3RISE
        If lst.Count = 0 Then

            'Software\Microsoft\Windows\CurrentVersion\Uninstall\KDRS_K/3 WISE_V10.3_SP1_RZ02
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*Kingdee K/3 WISE*", DisplayName, DisplayVersion)
            If DisplayName <> "" Then
                lst.Add(New SearchParameter(CStr(IIf(DisplayVersion = "", DisplayName, DisplayName & " V" & DisplayVersion)), ""))
            Else
                ' Reached only when the native view gave no matching DisplayName; on 64-bit
                ' Windows, entries from 32-bit installers are kept under Wow6432Node.
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*Kingdee K/3 WISE*", DisplayName, DisplayVersion)

                If (DisplayName <> "") Then
                    lst.Add(New SearchParameter(CStr(IIf(DisplayVersion = "", DisplayName, DisplayName & " V" & DisplayVersion)), ""))
                End If
            End If
        End If

        If lst.Count = 0 Then
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*Kingdee K/3 RISE*", DisplayName, DisplayVersion)
            If DisplayName <> "" Then
                lst.Add(New SearchParameter(CStr(IIf(DisplayVersion = "", DisplayName, DisplayName & " V" & DisplayVersion)), ""))
            Else
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*Kingdee K/3 RISE*", DisplayName, DisplayVersion)
                If (DisplayName <> "") Then
                    lst.Add(New SearchParameter(CStr(IIf(DisplayVersion = "", DisplayName, DisplayName & " V" & DisplayVersion)), ""))
                End If
            End If
        End If

        Return lst
    End Function

    ''' <summary>
    ''' Compares the DisplayName of each subkey of HKLM\strzcb with the Like pattern. A match that
    ''' has a DisplayVersion ends the scan. A match without one is kept, but the scan goes on, so a
    ''' later match can replace it. An exception ends the scan silently with whatever was assigned
    ''' so far. A missing parent key leaves both ByRef values untouched.
    ''' </summary>
    Private Shared Sub SearchRegedit(ByVal strzcb As String, ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim regkey As RegistryKey = Nothing
        Dim SubKeyName As String
        Dim TempDisplayName As String
        Dim regAdd As RegistryKey

        '在HKEY_LOCAL_MACHINE中打开Software\Microosoft\Windows\CurrentVersion\Uninstall项
        regAdd = Registry.LocalMachine.OpenSubKey(strzcb)
        If regAdd Is Nothing Then
            Exit Sub
        End If

        Try
            Dim SubKeyNames As String() = regAdd.GetSubKeyNames()
            For Each SubKeyName In SubKeyNames
                ' Closes the previous subkey before the next one is opened, so only one subkey
                ' handle is held at a time; the last one is closed in Finally.
                If regkey IsNot Nothing Then regkey.Close()
                regkey = regAdd.OpenSubKey(SubKeyName)
                TempDisplayName = CStr(regkey.GetValue("DisplayName"))

                If Not TempDisplayName Like LikeName Then
                    ' 不符合就查找其他的
                Else
                    DisplayName = TempDisplayName
                    DisplayVersion = regkey.GetValue("DisplayVersion", "").ToString.Trim

                    ' Example: DisplayName "Kingdee K/3 WISE V10.3" with DisplayVersion "V10.3"
                    ' becomes name "Kingdee K/3 WISE" and version "10.3", which the callers join
                    ' again as "Kingdee K/3 WISE V10.3".
                    If DisplayVersion <> "" Then
                        If DisplayName.Contains(DisplayVersion) Then
                            DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                        End If
                        If DisplayVersion.ToUpper.StartsWith("V") Then
                            DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                        End If
                        Exit For
                    End If

                End If
            Next
        Catch
        Finally
            ' Runs after a normal finish, after Exit For and after a caught exception alike.
            If regkey IsNot Nothing Then regkey.Close()
            If regAdd IsNot Nothing Then
                regAdd.Close()
            End If
        End Try
    End Sub

End Class

' 金蝶K/3产品系列
Public Class KDk3StdSQL
    Inherits KDk3IndSQL

    ''' <summary>
    ''' Returns as soon as a vendor subkey matches, so the uninstall search below runs only when
    ''' none matched.
    ''' </summary>
    Protected Overrides Function InstallResults() As List(Of SearchParameter)
        Dim lst As New List(Of SearchParameter)
        Dim strVersions As String() = RegistryHelper.EnumKeys(Registry.LocalMachine, "SOFTWARE\金蝶软件(中国)有限公司")
        If strVersions.Length > 0 Then
            For i As Int32 = 0 To strVersions.Length - 1
                ' Each subkey name is treated as a product name, either exactly "金蝶 K/3" or "金蝶
                ' K/3 V" followed by more text.
                If strVersions(i) = "金蝶 K/3" OrElse strVersions(i) Like "金蝶 K/3 V*" Then
                    ' Of the two accepted forms, only the "金蝶 K/3 V*" form contains a V, so that
                    ' name already carries its version and is returned as it is.
                    If strVersions(i).Contains("V") Then
                        ' 找到版本号了
                        lst.Add(New SearchParameter(strVersions(i), ""))
                        Return lst
                    End If
                    ' For the bare "金蝶 K/3" key, the first name EnumKeys returns is used as the
                    ' version; for example, a child "12.0" gives "金蝶 K/3 V12.0". With no children,
                    ' the bare name is returned.
                    Dim strSubKeys As String() = RegistryHelper.EnumKeys(Registry.LocalMachine, "SOFTWARE\金蝶软件(中国)有限公司\" & strVersions(i))
                    If strSubKeys.Length > 0 Then
                        lst.Add(New SearchParameter(strVersions(i) & " V" & strSubKeys(0), ""))
                        Return lst
                    Else
                        lst.Add(New SearchParameter(strVersions(i), ""))
                        Return lst
                    End If
                End If
            Next
        End If

        Dim DisplayName As String, DisplayVersion As String

        DisplayName = ""
        DisplayVersion = ""

        'Software\Microsoft\Windows\CurrentVersion\Uninstall\KDRS_K/3 WISE_V10.3_SP2

        ' 在卸载信息中查找金蝶K/3标准版
        If lst.Count = 0 Then

            'Software\Microsoft\Windows\CurrentVersion\Uninstall\KDRS_K/3 WISE_V10.3_SP1_RZ02
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*金蝶 K/3*", DisplayName, DisplayVersion)
            ' The pattern also matches longer names, but an entry is accepted only if its name is
            ' exactly "金蝶 K/3" after SearchRegedit has stripped the version. For example, "金蝶 K/3
            ' 12.0" with version "12.0" passes.
            If DisplayName = "金蝶 K/3" Then
                lst.Add(New SearchParameter(CStr(IIf(DisplayVersion = "", DisplayName, DisplayName & " V" & DisplayVersion)), ""))
            Else
                ' Runs whenever the native result was not exactly "金蝶 K/3", including when it was
                ' a different K/3 entry. If this scan matches nothing, DisplayName keeps the value
                ' from the first scan, which already failed the test.
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*金蝶 K/3*", DisplayName, DisplayVersion)

                If (DisplayName = "金蝶 K/3") Then
                    lst.Add(New SearchParameter(CStr(IIf(DisplayVersion = "", DisplayName, DisplayName & " V" & DisplayVersion)), ""))
                End If
            End If
        End If

        ' An empty list means that neither the vendor key nor either uninstall view gave an
        ' accepted product.
        Return lst
    End Function

    ''' <summary>
    ''' The scan is the same as KDk3RISESQL.SearchRegedit, but each class holds its own private
    ''' copy, so a change to one does not reach the other.
    ''' </summary>
    Private Shared Sub SearchRegedit(ByVal strzcb As String, ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim regkey As RegistryKey = Nothing
        Dim SubKeyName As String
        Dim TempDisplayName As String
        Dim regAdd As RegistryKey

        '在HKEY_LOCAL_MACHINE中打开Software\Microosoft\Windows\CurrentVersion\Uninstall项
        regAdd = Registry.LocalMachine.OpenSubKey(strzcb)
        If regAdd Is Nothing Then
            Exit Sub
        End If

        Try
            Dim SubKeyNames As String() = regAdd.GetSubKeyNames()
            For Each SubKeyName In SubKeyNames
                If regkey IsNot Nothing Then regkey.Close()
                regkey = regAdd.OpenSubKey(SubKeyName)
                TempDisplayName = CStr(regkey.GetValue("DisplayName"))

                If Not TempDisplayName Like LikeName Then
                    ' 不符合就查找其他的
                Else
                    DisplayName = TempDisplayName
                    DisplayVersion = regkey.GetValue("DisplayVersion", "").ToString.Trim

                    If DisplayVersion <> "" Then
                        If DisplayName.Contains(DisplayVersion) Then
                            DisplayName = DisplayName.Replace(DisplayVersion, "").Trim
                        End If
                        If DisplayVersion.ToUpper.StartsWith("V") Then
                            DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                        End If
                        Exit For
                    End If

                End If
            Next
        Catch
        Finally
            If regkey IsNot Nothing Then regkey.Close()
            If regAdd IsNot Nothing Then
                regAdd.Close()
            End If
        End Try
    End Sub

End Class
