''' <summary>
''' Provides the string helpers the table uses for names and values, plus a snapshot of the current
''' table's _values list held in SavedFieldNames. CaptureFieldNames fills the snapshot and
''' RestoreFieldNames copies it back by position, so a capture must come first; _idxMemUpdate calls
''' this pair around UpdateRecord. Every method except TranslateDBFieldToIdxMemFormat catches its
''' own exceptions, logs them through ErrorLogger and returns a fallback (an empty or partial
''' string, or False) instead of throwing.
''' </summary>
Public Class _idxMemUtil

    Private SavedFieldNames As _idxMemSet
    Private ParentTable As IdxMem

    Friend Sub New(ByVal Parent As IdxMem)
        ParentTable = Parent
    End Sub

#Region "** PUBLIC METHODS, FUNCTIONS"

    ''' <summary>
    ''' Builds a new string one character at a time: a character that VB string comparison places
    ''' below a resource threshold is swapped for a resource replacement, others are copied; on an
    ''' exception the characters gathered so far are returned.
    ''' </summary>
    Friend Function ReplaceControlChars(ByVal thisString As String) As String
        Dim OutData As String = String.Empty

        Dim counter As Integer
        Try
            For counter = 0 To thisString.Length - 1
                If thisString.Substring(counter, 1) < ResourceStrings.GetString(771841882) Then
                    OutData &= ResourceStrings.GetString(771874786)
                Else
                    OutData &= thisString.Substring(counter, 1)
                End If
            Next
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)

        End Try
        Return OutData

    End Function

    ''' <summary>
    ''' First the Mid statement overwrites in place each character whose Asc code is under 32 or
    ''' over 126, code 222 excepted. Then, only if the quote mark occurs, each character equal to it
    ''' is swapped for a resource replacement, and the result is wrapped in the quote mark at both
    ''' ends.
    ''' </summary>
    Friend Function QuoteString(ByVal MaskString As String) As String
        Dim RetVal As String = String.Empty
        Dim ThisChar As String
        Try
            For counter As Integer = 1 To Len(MaskString)
                ThisChar = Mid(MaskString, counter, 1)

                If ((Asc(ThisChar) < 32) Or (Asc(ThisChar) > 126)) And Not (Asc(ThisChar) = 222) Then
                    Mid(MaskString, counter, 1) = ResourceStrings.GetString(771873773)
                End If
            Next


            If MaskString.Contains(ResourceStrings.GetString(771860841)) Then
                Dim MaskString2 As String = MaskString
                MaskString = String.Empty
                For charIndex As Integer = 0 To MaskString2.Length - 1
                    If MaskString2.Substring(charIndex, 1) <> ResourceStrings.GetString(771860841) Then
                        MaskString &= MaskString2.Substring(charIndex, 1)
                    Else
                        MaskString &= ResourceStrings.GetString(771866957)
                    End If
                Next
            End If
            RetVal = ResourceStrings.GetString(771860841) & MaskString & ResourceStrings.GetString(771860841)
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
        Return RetVal

    End Function
    Public Function RemoveSingleQuotes(ByVal StringToModify As String) As String
        Dim RetVal As String = String.Empty
        Try
            ' Strips one leading mark (either of two resource strings) and, only then, one
            ' trailing mark; the ends need not match. A lone mark leaves an empty string whose
            ' trailing check throws and is caught, so empty comes back either way.
            If (StringToModify.Length > 0) AndAlso (StringToModify.Substring(0, 1) = ResourceStrings.GetString(771860841) Or StringToModify.Substring(0, 1) = ResourceStrings.GetString(771874091)) Then
                StringToModify = StringToModify.Substring(1, StringToModify.Length - 1)
                If StringToModify.Substring(StringToModify.Length - 1, 1) = ResourceStrings.GetString(771860841) Or StringToModify.Substring(StringToModify.Length - 1, 1) = ResourceStrings.GetString(771874091) Then
                    StringToModify = StringToModify.Substring(0, StringToModify.Length - 1)
                End If
            End If
            RetVal = StringToModify
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
        Return RetVal

    End Function

    Public Function PadString(ByVal InString As String, ByVal SizeToAchieve As Integer) As String
        'This function will pad out a string if too short. If too long, it will truncate the string
        'to the size specified in SizeToAchieve.
        Dim RetVal As String = Trim(InString)
        Try
            ' Sizes above 99 throw into the local catch, so the caller gets an empty string.
            ' Example: " ab " with size 5 is trimmed to "ab" and gets the first 3 characters of
            ' the pad resource; "abcdefg" with size 5 becomes "abcde".
            If SizeToAchieve > 99 Then
                Throw New ApplicationException(ResourceStrings.GetString(771841899)) 'Maximum size is 99 
            ElseIf RetVal.Length < SizeToAchieve Then
                RetVal &= ResourceStrings.GetString(771841698).Substring(0, SizeToAchieve - RetVal.Length)
            ElseIf RetVal.Length > SizeToAchieve Then
                RetVal = RetVal.Substring(0, SizeToAchieve)
            End If

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return String.Empty
        End Try
        Return RetVal

    End Function

    ''' <summary>
    ''' Names without the marker are returned unchanged. Otherwise each marker is replaced first,
    ''' then the marker is inserted before every character inside a resource-defined inclusive
    ''' range. There is no exception handling, so a Nothing name throws to the caller.
    ''' </summary>
    Public Function TranslateDBFieldToIdxMemFormat(ByVal SchemaFieldName As String) As String

        Dim Converted As String = String.Empty


        If SchemaFieldName.Contains(ResourceStrings.GetString(771838487)) Then
            SchemaFieldName = SchemaFieldName.Replace(ResourceStrings.GetString(771838487), ResourceStrings.GetString(771838503))
            For count As Integer = 0 To SchemaFieldName.Length - 1

                If SchemaFieldName.Substring(count, 1) >= ResourceStrings.GetString(771867525) And SchemaFieldName.Substring(count, 1) <= ResourceStrings.GetString(771838511) Then
                    Converted &= ResourceStrings.GetString(771838487)
                End If
                Converted &= SchemaFieldName.Substring(count, 1)
            Next
        Else
            Converted = SchemaFieldName
        End If

        Return Converted

    End Function

#End Region

#Region "** PRIAVTE FUNCTIONS, PROCEDURES"

    Friend Sub CaptureFieldNames()
        Dim counter As Integer
        Try
            ' A new set replaces any earlier snapshot, each entry stored as its ToString text.
            SavedFieldNames = New _idxMemSet
            For counter = 0 To ParentTable.Setup.CurrentTable._values.Count - 1
                SavedFieldNames.Add(ParentTable.Setup.CurrentTable._values(counter).ToString)
            Next
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try

    End Sub

    Friend Sub RestoreFieldNames()
        Dim counter As Integer
        Try
            ' Writes back by position over the current count, so it expects the same length as at
            ' capture; with no prior capture, indexing Nothing throws and is only logged.
            For counter = 0 To ParentTable.Setup.CurrentTable._values.Count - 1
                ParentTable.Setup.CurrentTable._values(counter) = SavedFieldNames(counter).ToString
            Next

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)

        End Try

    End Sub

    ''' <summary>
    ''' Removes every occurrence of a two-character resource sequence from the caller's string in
    ''' place; returns True when the scan ends or the string is empty, False when an exception is
    ''' caught.
    ''' </summary>
    Friend Function RemoveEscapedPairs(ByRef stringToModify As String) As Boolean
        Dim stringLoop As Integer
        Try
            stringLoop = 0
            If (stringToModify.Length > 0) Then

                For stringLoop = 0 To stringToModify.Length - 2
                    Try
                        If (stringToModify.Substring(stringLoop, 2) = ResourceStrings.GetString(771841874)) Then
                            ' Next adds 1 back, so the same position is tested again on the
                            ' characters that slid into it; a match removed at 3 leaves stringLoop
                            ' 2, and the next pass tests 3.
                            stringToModify = stringToModify.Substring(0, stringLoop) + stringToModify.Substring(stringLoop + 2, stringToModify.Length - stringLoop - 2)
                            stringLoop = stringLoop - 1                 ' Step back 1 so we don't miss any further pairs 
                        End If

                        ' The For bound was fixed from the original length, so this exit keeps
                        ' Substring from reading past the shortened string; once it holds, fewer
                        ' than two characters remain ahead, so no pair is missed.
                        If (stringLoop >= stringToModify.Length - 2) Then       'Prevent looking beyond end of string 
                            Exit For
                        End If
                    Catch ex As Exception
                        If ParentTable.Debug.DebugMode = False Then
                            ParentTable.Debug.Exception = ex
                            Return False
                        Else
                            ErrorLogger.ShowException(ex, String.Empty)
                            Return False
                        End If
                    End Try
                Next
            End If
            Return True

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try
    End Function

    Friend Function TrimQuotes(ByRef stringToModify As String) As Boolean

        Try
            ' Same stripping as RemoveSingleQuotes but on the caller's string. True only when both
            ' a leading and a trailing mark went; with only a leading mark the string still loses
            ' it and False is returned.
            If (stringToModify.Length > 0) AndAlso (stringToModify.Substring(0, 1) = ResourceStrings.GetString(771860841) Or stringToModify.Substring(0, 1) = ResourceStrings.GetString(771874091)) Then
                stringToModify = stringToModify.Substring(1, stringToModify.Length - 1)
                If stringToModify.Substring(stringToModify.Length - 1, 1) = ResourceStrings.GetString(771860841) Or stringToModify.Substring(stringToModify.Length - 1, 1) = ResourceStrings.GetString(771874091) Then
                    stringToModify = stringToModify.Substring(0, stringToModify.Length - 1)
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try

    End Function

#End Region

End Class
