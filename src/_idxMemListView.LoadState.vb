' Holds the flag that tells whether the list was last filled by LoadUsingKey (True) or by Load
' (False).
Imports MySql.Data.MySqlClient
Imports System.Windows.Forms

Partial Public Class _idxMemListView
    Private _ReloadFromLoadUsingKey As Boolean = False
End Class
