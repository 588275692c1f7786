' Detects an installed accounting product from the local-machine registry and returns it as a list
' of search results for the inherited K3Std logic. It first reads a fixed vendor key under
' SOFTWARE for the display name, version and path. Only if that key gives no name does it scan the
' Uninstall entries, first the native view and then Wow6432Node, matching display names against a
' Like pattern. A found version is appended to the name as " V" plus the version.
Imports Std, Core, Microsoft.Win32
Imports Core.Enums
Public Class KisStdACC
    Inherits K3Std
    Protected Overrides Function InstallResults() As System.Collections.Generic.List(Of Std.SearchParameter)
        Dim Results As New List(Of SearchParameter)
        Dim DisplayName As String = ""
        Dim Path As String = ""
        '先从注册表的 HKEY_LOCAL_MACHINE\SOFTWARE\Kingdee\KDKIS_BZB查询 
        Dim Version As String = ""

        DisplayName = CStr(RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\Kingdee\KDKIS_BZB", "DisplayName"))
        If DisplayName <> "" Then
            Version = CStr(Common.FormatValue(RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\Kingdee\KDKIS_BZB", "Version"), iDataFormat.String))
            ' For example, a Version of "9.1" gives "Name V9.1", and an empty Version leaves the
            ' name unchanged.
            DisplayName &= CStr(IIf(Version <> "", " V" & Version, ""))
            Path = CStr(RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\Kingdee\KDKIS_BZB", "Path"))

            Results.Add(New SearchParameter(DisplayName, Path))
        End If
        '如果注册表中没有可用信息则在注册表的"Software\Microsoft\Windows\CurrentVersion\Uninstall”中查
        If Results.Count = 0 Then
            ' DisplayName and Version are both empty here and are filled ByRef only when a
            ' subkey's name matches.
            SearchRegedit("Software\Microsoft\Windows\CurrentVersion\Uninstall", "*金蝶KIS标准版*", DisplayName, Version)
            If DisplayName <> "" Then
                ' If no matching entry had a version, DisplayName holds the last matching name
                ' seen, so the fixed product name is reported instead.
                If Version = "" Then
                    DisplayName = "金蝶KIS标准版"
                End If
                ' Uninstall entries supply no install path here, so the path is left empty.
                Results.Add(New SearchParameter(DisplayName & CStr(IIf(Version <> "", " V" & Version, "")), ""))
            Else   'Windows XP  Windows 7  中有区别
                SearchRegedit("SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\Uninstall", "*金蝶KIS标准版*", DisplayName, Version)
                If DisplayName <> "" Then
                    '防止搜索到如“金蝶K3标准版帮助”等
                    If Version = "" Then
                        DisplayName = "金蝶KIS标准版"
                    End If
                    Results.Add(New SearchParameter(DisplayName & CStr(IIf(Version <> "", " V" & Version, "")), ""))
                End If
            End If
        End If

        Return Results
    End Function

    ''' <summary>
    ''' Scans every subkey of HKLM\strzcb and returns, through the ByRef arguments, the first entry
    ''' whose DisplayName matches LikeName and has a non-empty DisplayVersion. For example, "Prod
    ''' V9.1" with version "V9.1" becomes name "Prod" and version "9.1".
    ''' </summary>
    Private Shared Sub SearchRegedit(ByVal strzcb As String, ByVal LikeName As String, ByRef DisplayName As String, ByRef DisplayVersion As String)
        Dim regkey As RegistryKey = Nothing
        Dim regAdd As RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(strzcb)
        ' A missing key returns at once and leaves both ByRef values untouched.
        If regAdd Is Nothing Then Return
        Try
            For Each SubKeyName As String In regAdd.GetSubKeyNames()
                ' Only one subkey handle is open at a time, and the last one is closed in Finally.
                If regkey IsNot Nothing Then regkey.Close()
                regkey = regAdd.OpenSubKey(SubKeyName)

                Dim TempDisplayName As String = CStr(regkey.GetValue("DisplayName"))
                If Not TempDisplayName Like LikeName Then
                    Continue For
                End If
                DisplayName = TempDisplayName
                DisplayVersion = regkey.GetValue("DisplayVersion", "").ToString().Trim()
                If DisplayVersion <> "" Then
                    If DisplayName.Contains(DisplayVersion) Then
                        DisplayName = DisplayName.Replace(DisplayVersion, "").Trim()
                    End If
                    If DisplayVersion.ToUpper().StartsWith("V") Then
                        DisplayVersion = DisplayVersion.Substring(1, DisplayVersion.Length - 1)
                    End If
                    ' A match without a version does not stop the loop, but it has already
                    ' overwritten DisplayName.
                    Exit For
                End If
            Next
        Catch
        Finally
            ' Handles are closed whether the loop ends by Exit For, by running out of subkeys or
            ' by an exception. Exceptions are dropped, so the ByRef values keep whatever was set
            ' before the failure.
            If regkey IsNot Nothing Then regkey.Close()
            If regAdd IsNot Nothing Then
                regAdd.Close()
            End If
        End Try

    End Sub
End Class
