''' <summary>
''' Holds a debug flag, defaulting to on, and a stored exception for an IdxMem instance, and turns a
''' list of numbers joined by a separator back into text. The property accessors pass any failure to
''' ErrorLogger.ShowException instead of throwing it. DecryptIt finds each separator, looked up
''' through ResourceStrings.GetString, from the current position. It maps each numeric segment n to
''' the character Chr((n + 100) * 2 / 20) and appends it to the result.
''' </summary>
Public Class _idxMemDebug
    Protected [_Exception] As Exception
    Friend _debugEnabled As Boolean = True

    Private _idxMem As IdxMem

    Friend Sub New(ByRef sender As IdxMem)
        _idxMem = sender
    End Sub

    Property DebugMode() As Boolean
        Get
            Try
                Return _debugEnabled
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                _debugEnabled = Value
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Set
    End Property

    Property Exception() As Exception
        Get
            Try
                Return [_Exception]
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Exception)
            Try
                [_Exception] = Value
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' No return type is declared, so this returns Object. DecryptIt holds the text built so far.
    ''' Empty or one-character input returns String.Empty because the loop exits before any search.
    ''' </summary>
    Function DecryptIt(ByVal Text As String)
        Dim txt As String = String.Empty
        Dim selstart As Integer = 0
        Dim currentpos As Integer = 0
        Dim encryptedtxt As String
        Dim cnt As Integer = 0
        encryptedtxt = String.Empty
        DecryptIt = String.Empty

        For cnt = 1 To Text.Length
            If cnt = Text.Length Then Exit For

            Dim nextpos As Integer = 0

            ' InStr is 1-based and returns 0 when no separator is found at or after position cnt.
            nextpos = InStr(cnt, Text, ResourceStrings.GetString(771881299))
            currentpos = cnt
            currentpos = currentpos - 1
            ' Moving cnt to the separator position makes the For's increment start the next search
            ' one character after it.
            cnt = nextpos

            If cnt = 0 Then
                ' The End
                For ext As Integer = currentpos To Text.Length
                    If ext = Text.Length Then Exit For
                    encryptedtxt = encryptedtxt & Text.Chars(ext)
                Next

                Dim encr As String
                encr = String.Empty
                ' The digit string is converted to a number here, so the three steps give (n +
                ' 100) / 10. For example, "550" becomes 1300 / 20 = 65, and Chr(65) is "A".
                encryptedtxt = encryptedtxt + 100
                encryptedtxt = encryptedtxt * 2
                encryptedtxt = encryptedtxt / 20

                encr = Chr(encryptedtxt)
                txt = txt + encr

                DecryptIt = txt
                Exit For

            ElseIf currentpos > selstart Then
                ' nextpos becomes the separator's 0-based index, and the copy loop stops before
                ' it, so the separator is left out.
                nextpos = nextpos - 1
                For ext As Integer = currentpos To nextpos
                    If ext = nextpos Then Exit For
                    encryptedtxt = encryptedtxt & Text.Chars(ext)
                Next

                encryptedtxt = encryptedtxt + 100
                encryptedtxt = encryptedtxt * 2
                encryptedtxt = encryptedtxt / 20

                Dim encr As String
                encr = Chr(encryptedtxt)
                ' Cleared so the next segment's digits do not join this one's.
                encryptedtxt = String.Empty

                txt = txt + encr
                DecryptIt = txt

            Else
                ' Reached on the first pass, where currentpos is 0 and equals selstart, so the
                ' first segment is copied from index 0.
                selstart = currentpos
                nextpos = nextpos - 1
                For slct As Integer = 0 To nextpos
                    If slct = nextpos Then Exit For
                    encryptedtxt = encryptedtxt & Text.Chars(slct)

                Next
                encryptedtxt = encryptedtxt + 100
                encryptedtxt = encryptedtxt * 2
                encryptedtxt = encryptedtxt / 20

                Dim encr As String
                encr = Chr(encryptedtxt)
                encryptedtxt = String.Empty

                txt = txt + encr
                DecryptIt = txt

            End If

        Next

    End Function

End Class
