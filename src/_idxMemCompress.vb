' Writes and reads an IdxMem instance's table data as a gzip-compressed file, and both directions
' first pass CheckEngineLicense. WriteCompressed handles only the TAB format. It writes a
' tab-joined header of column names from Setup.CurrentTable, then every stored value of each
' DataHolder set on its own line. ReadCompressed confirms the table through DB.TableExists and
' hands the read to DataLink.ReadTable. Both methods work on the IdxMem passed to the constructor
' and use its Debug.DebugMode to choose between logging an error and rethrowing it.
Imports System.Data.OleDb
Imports System.IO
Imports Microsoft.VisualBasic.FileIO
Imports System.Text
Imports MySql.Data.MySqlClient
Imports System.Globalization.CultureInfo
Imports System.IO.Compression

Public Class _idxMemCompress
    Private _idxMemBase As IdxMem

    Dim theCompressString As clsCompressString

    Public Sub New(ByVal IdMem as IdxMem)

        Try
            _idxMemBase = IdMem
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the license check passes and the whole TAB file is written. A failed
    ''' license check leaves the default False and touches no file.
    ''' </summary>
    Public Function WriteCompressed() As Boolean
        Try
            If _idxMemBase.Setup.CheckEngineLicense(ResourceStrings.GetString(771870892), False) Then

                ' Set up front, and every failure path below overwrites it with False.
                WriteCompressed = True

                Dim csDataStream As GZipStream
                Select Case _idxMemBase.DB.DBFormat
                    Case IdxMem.dbFormat.TAB
                        Try
                            ' Open New Compressed File
                            Dim afileStream As New FileStream(_idxMemBase.DB.PathName & ResourceStrings.GetString(771871043) & _idxMemBase.DB.FileName, FileMode.Create)

                            csDataStream = New GZipStream(afileStream, CompressionMode.Compress)

                            Dim ssWriter As New StreamWriter(csDataStream)

                            Dim currentLine As String = String.Empty
                            ' Create Column Names' List

                            Dim icol As Integer
                            ' Each non-empty column name is followed by a tab, so the header ends
                            ' with one, and empty names are dropped. For names A, empty, C the
                            ' header is A tab C tab, while each set below still yields three value
                            ' lines.
                            For icol = 0 To _idxMemBase.Setup.CurrentTable._values.Count - 1
                                If _idxMemBase.Setup.CurrentTable._values(icol) <> String.Empty Then currentLine = currentLine & _idxMemBase.Setup.CurrentTable._values(icol) & vbTab
                            Next

                            If _idxMemBase.DB.DBFormat = IdxMem.dbFormat.TAB Then
                                ssWriter.WriteLine(currentLine)
                            End If

                            Dim i As Integer
                            ' Each DataHolder item must be an _idxMemSet, or the cast throws into
                            ' the catch below.
                            For i = 0 To _idxMemBase.DataHolder.Count - 1

                                Dim oValues As _idxMemSet = CType(_idxMemBase.DataHolder.Item(i), _idxMemSet)
                                Dim ia As Integer
                                ' Each stored value goes on its own line, and CurrentTable._values.Count
                                ' values are read from every set.
                                For ia = 0 To _idxMemBase.Setup.CurrentTable._values.Count - 1
                                    ssWriter.WriteLine(oValues.Item(ia))
                                Next
                            Next

                            ' Closing the writer flushes it and closes the gzip and file streams
                            ' beneath it. The gzip data is complete only after this, so leaving
                            ' early would leave a truncated file.
                            ssWriter.Close()
                            ssWriter.Dispose()
                            ssWriter = Nothing
                            Exit Try

                        Catch ex As Exception
                            ' Closing the gzip stream also closes the file.
                            If csDataStream IsNot Nothing Then csDataStream.Close()
                            ' With DebugMode off, the exception is stored on Debug.Exception and
                            ' rethrown, and the outer catch then logs it and returns False. With
                            ' DebugMode on, it is logged once here.
                            If Not _idxMemBase.Debug.DebugMode Then
                                _idxMemBase.Debug.Exception = ex
                                Throw New ApplicationException(ex.Message)
                            Else

                                ErrorLogger.ShowException(ex, String.Empty)
                            End If
                            WriteCompressed = False
                        End Try
                        ' End Tab Delimited Export
                    Case Else

                        WriteCompressed = False

                        ' Every format other than TAB is refused, and this exception goes straight
                        ' to the outer catch.
                        Throw New ApplicationException(ResourceStrings.GetString(771870913))

                End Select
            End If
        Catch Ex As Exception
            ' The outer catch logs and does not rethrow, so callers get no exception from this
            ' method, only False.
            ErrorLogger.ShowException(Ex, String.Empty)
            WriteCompressed = False
        End Try
    End Function


    ''' <summary>
    ''' Returns the result of DataLink.ReadTable(True). It returns 0 when the license check fails or
    ''' an error is logged in DebugMode, and -1 only if the second TableExists call below answers
    ''' False.
    ''' </summary>
    Public Function ReadCompressed() As Integer
        Try

            If Not _idxMemBase.Setup.CheckEngineLicense(ResourceStrings.GetString(771870763), False) Then
                Exit Try ' Invalid License for Feature
            End If

            ' A missing table or file is an error. It is rethrown or logged as DebugMode
            ' decides, and the result is 0.
            If Not _idxMemBase.DB.TableExists() Then
                Throw New Exception(ResourceStrings.GetString(771870812) & _idxMemBase.DB.PathName & ResourceStrings.GetString(771871043) & _idxMemBase.DB.FileName & ResourceStrings.GetString(771872664))
            Else
                ' TableExists runs a second time here, and each call can open a new database
                ' connection.
                If _idxMemBase.DB.TableExists Then
                    ReadCompressed = _idxMemBase.DataLink.ReadTable(True)
                Else
                    ReadCompressed = -1
                End If
            End If

        Catch ex As Exception
            If Not _idxMemBase.Debug.DebugMode Then
                ' Debug.Exception keeps the original exception. The ApplicationException that
                ' reaches the caller carries only its message, because nothing else in this method
                ' catches it.
                _idxMemBase.Debug.Exception = ex
                Throw New ApplicationException(ex.Message)
            Else
                ErrorLogger.ShowException(ex, String.Empty)
            End If
            ReadCompressed = 0
        End Try
    End Function

End Class

''' <summary>
''' Only the type of a field of _idxMemCompress.
''' </summary>
Public Class clsCompressString
End Class
