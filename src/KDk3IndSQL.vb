Imports Std

''' <summary>
''' The base of the K/3 collectors, which only find installs; nothing in this code calls a member of
''' its own.
''' </summary>
Public MustInherit Class KDk3IndSQL
    Inherits LibFinCollect
End Class
