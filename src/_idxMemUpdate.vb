''' <summary>
''' Keeps a list of key field numbers and runs updates of the parent table's record through its Data
''' object. Update and UpdateAtIndex follow the same order: if Writing is not yet set they clear
''' CloseForRead and the written flag and set Writing, then snapshot the current table's _values
''' list through Util, return -1 when Data.IsKeyExists reports no match, call Data.UpdateRecord and
''' copy the snapshot back. They differ only in the Boolean passed to UpdateRecord and in Update's
''' access check. UpdateKeys starts empty and ResetUpdateKeys empties it again.
''' </summary>
Public Class _idxMemUpdate

    Friend UpdateKeys As _idxMemSet
    Private ParentTable As IdxMem

    Friend Sub New(ByRef Parent As IdxMem)
        Try
            ParentTable = Parent
            UpdateKeys = New _idxMemSet()
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub


    Public Function AddUpdateKey(ByVal FieldEnum As Integer) As Boolean

        Try
            If ParentTable.Setup.ValidateAccess(ResourceStrings.GetString(771881323), False) = False Then Return False

            ' A number above the last column index throws; outside debug mode that reaches the
            ' caller as an ApplicationException, in debug mode it is logged and False is returned.
            If FieldEnum > ParentTable.Setup.CurrentTable._values.Count - 1 Then Throw New Exception(ResourceStrings.GetString(771881096) & FieldEnum.ToString & IndexFlags._defaultTitle)
            ' The field number is stored as text, and duplicates are not checked, so adding a
            ' field twice records it twice.
            UpdateKeys.Add(FieldEnum.ToString)
            Return True

        Catch ex As Exception
            If ParentTable.Debug.DebugMode = False Then
                ParentTable.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            Else
                ErrorLogger.ShowException(ex, String.Empty)
                Return False
            End If
        End Try

    End Function

    Public Function ResetUpdateKeys() As Boolean

        Try
            If ParentTable.Setup.ValidateAccess(ResourceStrings.GetString(771881164), False) = False Then Return False
            UpdateKeys = New _idxMemSet
            Return True

        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
            Return False
        End Try

    End Function

    ''' <summary>
    '''  Update rows in the dataset
    '''  Uses keys set with else using primary DBKey 
    ''' </summary>
    ''' <returns>Index of first record updated - returns -1 if not found</returns>
    Public Function Update() As Integer

        Try
            If ParentTable.Setup.ValidateAccess(ResourceStrings.GetString(771881192), False) = False Then Return -1

            ' Only the first update of a writing run resets CloseForRead and the written flag;
            ' later calls while Writing is True go straight to the update.
            If Not ParentTable.Writing Then
                ParentTable.Data.CloseForRead = False
                ParentTable.Data.SetIsWritten(False)
                ParentTable.Writing = True
            End If

            ' The field names are saved before the update and written back afterwards, so the
            ' update leaves them as they were.
            ParentTable.Util.CaptureFieldNames()
            If ParentTable.Data.IsKeyExists() = False Then Return -1
            ' False selects the key-matched update, while UpdateAtIndex passes True for the record
            ' at the current index; RetVal is whatever UpdateRecord returns.
            Dim RetVal As Integer = ParentTable.Data.UpdateRecord(False)
            ParentTable.Util.RestoreFieldNames()

            Return RetVal

        Catch ex As Exception
            If ParentTable.Debug.DebugMode = False Then
                ParentTable.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            Else
                ErrorLogger.ShowException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

    Public Function UpdateAtIndex() As Integer

        Try
            'Update the data at the current index position
            '--------------------------------------------------
            If Not ParentTable.Writing Then
                ParentTable.Data.CloseForRead = False
                ParentTable.Data.SetIsWritten(False)
                ParentTable.Writing = True
            End If
            ParentTable.Util.CaptureFieldNames()
            If ParentTable.Data.IsKeyExists() = False Then Return -1
            Dim RetVal As Integer = ParentTable.Data.UpdateRecord(True)
            ParentTable.Util.RestoreFieldNames()
            Return RetVal

        Catch ex As Exception
            If ParentTable.Debug.DebugMode = False Then
                ParentTable.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            Else
                ErrorLogger.ShowException(ex, String.Empty)
                Return -1
            End If
        End Try
    End Function

End Class
