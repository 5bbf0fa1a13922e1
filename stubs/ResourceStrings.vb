' Stand-in for the product's hidden-string store. It decodes nothing: it looks the id up in
' My.Resources (which holds only the format values a computation needs) and otherwise returns
' "[id]", so every message stays hidden but says which one it is.
Friend Module ResourceStrings
    Friend Function GetString(ByVal id As Integer) As String
        Dim value As String = My.Resources.GetResourceManager().GetString(id.ToString(), My.Resources.GetResourceCulture())
        If value Is Nothing Then Return "[" & id & "]"
        Return value
    End Function
End Module
