Imports Core
Imports Microsoft.Win32

Public Class KdHelp
    ''' <summary>
    ''' The KIS install folder: the value Path of the key that KisStdACC reads, or "" when absent.
    ''' </summary>
    Public Shared Function GetKingDeePath() As String
        Return Common.FormatValue(RegistryHelper.GetValue(Registry.LocalMachine, "SOFTWARE\Kingdee\KDKIS_BZB", "Path"))
    End Function
End Class
