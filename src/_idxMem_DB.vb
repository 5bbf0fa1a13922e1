' Holds the storage settings of one IdxMem instance: format, path, file and table names, SQL
' fragments, a JET connection string, a compression flag, and read and write option objects. Most
' properties wrap a field in a Try block that logs through ErrorLogger instead of throwing. Some
' setters also change other state. Setting FileName moves the directory into PathName and clears
' the JET connection string, a non-empty JETConnectionString clears PathName and FileName, and
' DBFormat sets WriteOptions.Contains. TableExists combines these settings with the owner's Setup
' and DataLink to look for the table as a file or through OleDb or MySQL schema data.
Imports System
Imports System.Data.OleDb
Public Class _idxMem_DB
	'Public Fields
	Public ReadOptions As _idxMemReadOptions
	Public WriteOptions As _idxMemWriteOptions

	'Non Exposed Fields in Class Properties
	Private _idxMemBase As IdxMem

	'Public Properties Internal Fields
	Protected _DbFormat As IdxMem.dbFormat = IdxMem.dbFormat.Unknown
	Protected _OverrideFormat As IdxMem.dbFormat = IdxMem.dbFormat.Unknown
	Protected _PathName As String
	Protected _TableName As String
	Protected _FileName As String
	Protected _SQLJoin As String
	Protected _SQLSelectKeyword As String
	Protected _SQLFollowing As String
	Protected _JETConnectionString As String
	Protected _UseCompression As Boolean = False

	' Private Properties Internal Fields

	Friend _skipFieldNotExist As Boolean = False
	''' <summary>
	''' Written by the DefaultDate getter and read by its setter.
	''' </summary>
	Friend _formattedDate As String

	Protected _SQLDistinct As Boolean = False

	''' <summary>
	''' The base reference is stored last. If either options constructor throws, the error is only
	''' logged and _idxMemBase stays Nothing, so TableExists and GetOleDBConnection would then fail
	''' when they use it.
	''' </summary>
	Friend Sub New(ByVal IdMem As IdxMem)
		Try
			_DbFormat = IdxMem.dbFormat.Unknown
			_PathName = String.Empty
			ReadOptions = New _idxMemReadOptions(IdMem) 'Initialize the public read options
			WriteOptions = New _idxMemWriteOptions(IdMem) 'Initialize the public write options
			_idxMemBase = IdMem ' Link the internal base name to the main idxMem Class
		Catch ex As Exception 'Don't Throw Exception
			ErrorLogger.ShowException(ex, String.Empty)
		End Try
	End Sub

	' Exposed Property SQLDistinct

	Public Property SQLDistinct() As Boolean
		Get
			Try
				Return _SQLDistinct
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get

		Set(ByVal Value As Boolean)
			Try
				_SQLDistinct = Value
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property

	' Exposed Property DefaultDate
	Default Public Property DefaultDate(ByVal FormatString As String) As Date
		Get
			' Nothing gives the default Date value, so the getter always returns it. The only
			' effect is storing that value, formatted with FormatString, in _formattedDate. An
			' invalid format string is logged and the return is unchanged.
			Dim ret As Date = Nothing
			Try
				_formattedDate = ret.ToString(FormatString)
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return ret
		End Get

		Set(ByVal Value As Date)
			Try
				Value = CType(_formattedDate, Date)
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property


	' Exposed Property SkipFieldNotExist

	Public Property SkipFieldNotExist() As Boolean
		Get
			Try
				Return _skipFieldNotExist
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get

		Set(ByVal Value As Boolean)
			Try
				_skipFieldNotExist = Value
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property


	' Additional Helpers

	'Exposed Property DBFormat

	Public Property DBFormat() As IdxMem.dbFormat
		Get
			Try
				Return _DbFormat
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get

		Set(ByVal Value As IdxMem.dbFormat)
			Try
				_DbFormat = Value
				' Reset to True first so that switching from JET or MDB to another format turns it
				' back on. Only JET and MDB leave it False.
				WriteOptions.Contains = True
				Select Case Value
					Case IdxMem.dbFormat.JET
						WriteOptions.Contains = False
					Case IdxMem.dbFormat.MDB
						WriteOptions.Contains = False
				End Select
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property

	''' <summary>
	''' Hands back DataLink's connection object as it is, without opening it. Returns Nothing if the
	''' lookup throws.
	''' </summary>
	Public ReadOnly Property GetOleDBConnection() As OleDbConnection
		Get
			Dim cConn As OleDbConnection = Nothing
			Try
				cConn = _idxMemBase.DataLink._oleDbConnection
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return cConn
		End Get
	End Property

	' Exposed Property PathName
	Public Property PathName() As String
		Get
			Dim ret As String = String.Empty
			Try
				ret = _PathName
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return ret
		End Get

		Set(ByVal Value As String)
			Try
				_PathName = Value
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property


	' Exposed Property FileName

	Public Property FileName() As String
		Get
			Dim ret As String = String.Empty
			Try
				ret = _FileName
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return ret
		End Get

		Set(ByVal Value As String)
			Try
				' For a value such as C:\data\t.txt, _FileName becomes t.txt and _PathName becomes
				' C:\data. An empty value clears only _FileName. Errors here are swallowed without
				' logging.
				If Value <> String.Empty Then
					_FileName = System.IO.Path.GetFileName(Value)
					Dim cPath As String = System.IO.Path.GetDirectoryName(Value)
					' A bare name gives an empty directory and a root path gives Nothing. VB
					' compares both equal to String.Empty, so the earlier PathName is kept.
					If cPath <> String.Empty Then _PathName = cPath
					' A file location and a JET connection string are never both left set by this
					' setter.
					_JETConnectionString = String.Empty	' Reset JET Connection String
				Else
					_FileName = String.Empty
				End If
			Catch
			End Try
		End Set
	End Property

	' Exposed Property SQLJoinStmt

	Public Property SQLJoinStmt() As String
		Get
			Dim ret As String = String.Empty
			Try
				ret = _SQLJoin
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return ret
		End Get

		Set(ByVal Value As String)
			Try
				_SQLJoin = Value
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property

	Public Property SQLSelectKeyWord() As String
		Get
			Dim ret As String = String.Empty
			Try
				ret = _SQLSelectKeyword
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return ret
		End Get

		Set(ByVal Value As String)
			Try
				_SQLSelectKeyword = Value
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property


	' Exposed Property SQLFollowing
	Public Property SQLFollowing() As String
		Get
			Dim ret As String = String.Empty
			Try
				ret = _SQLFollowing
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return ret
		End Get

		Set(ByVal Value As String)
			Try
				_SQLFollowing = Value
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property

	' Exposed Property TableName

	Public Property TableName() As String
		Get
			Dim ret As String = String.Empty
			Try
				ret = _TableName
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return ret
		End Get

		Set(ByVal Value As String)
			Try
				_TableName = Value
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property

	' Exposed Property JETConnectionString

	Public Property JETConnectionString() As String
		Get
			Dim ret As String = String.Empty
			Try
				ret = _JETConnectionString
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
			Return ret
		End Get

		Set(ByVal Value As String)
			Try
				_JETConnectionString = Value
				' This is the mirror of the FileName setter: a non-empty connection string clears
				' the file location. Setting it empty leaves PathName and FileName as they were.
				If Value <> String.Empty Then
					_PathName = String.Empty
					_FileName = String.Empty
				End If
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property


	'	Added Features

	Public Property UseCompression() As Boolean
		Get
			Try
				Return _UseCompression
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Get
		Set(ByVal Value As Boolean)
			Try
				_UseCompression = Value
			Catch ex As Exception 'Don't Throw Exception
				ErrorLogger.ShowException(ex, String.Empty)
			End Try
		End Set
	End Property


	' Exposed Function TableExists

	Public Function TableExists() As Boolean
		' Returns True on the first matching table and otherwise keeps the default False. Formats
		' that match neither branch below and have no file also end with False.
		Try

			' Without a license the answer is False and nothing is opened.
			If Not _idxMemBase.Setup.CheckEngineLicense(ResourceStrings.GetString(771839060), False) Then
				Return False
			End If

			' The same path that WriteCompressed writes, built from PathName, a resource string
			' and FileName.
			Dim fn As String = _PathName & ResourceStrings.GetString(771871043) & _FileName

			' And binds tighter than AndAlso, so the file is checked only for formats other than
			' JET and MYSQL. An existing file answers True at once. An MDB file that is missing
			' falls through to the schema query below.
			If _idxMemBase.DB._DbFormat <> IdxMem.dbFormat.JET _
				And _idxMemBase.DB._DbFormat <> IdxMem.dbFormat.MYSQL _
				AndAlso My.Computer.FileSystem.FileExists(fn) Then Return True

			Dim oTable As DataTable = Nothing
			If _idxMemBase.DB._DbFormat = IdxMem.dbFormat.MDB Or _idxMemBase.DB._DbFormat = IdxMem.dbFormat.JET Then
				' Connect(False) prepares DataLink._oleDbConnection, which is read on the next
				' line, so this order is required.
				_idxMemBase.DataLink.Connect(False) ' Init Connection

				Dim oCon As OleDbConnection = _idxMemBase.DataLink._oleDbConnection
				oCon.Open()

				' With a catalog, the database name is cut out of the connection string and used
				' to narrow the schema query.
				If _idxMemBase.DataLink._hasCatalog Then
                       Dim oConString As String = _idxMemBase.DataLink._oleDbConnection.ConnectionString
                       Dim _DbName As String = String.Empty
					' get source table database catalog
					Dim startPos As Integer = oConString.ToUpper().IndexOf(ResourceStrings.GetString(771860709))
					' A position of 0 is rejected too, so the keyword must not open the connection
					' string.
					If startPos <= 0 Then Throw New ApplicationException(ResourceStrings.GetString(771860724))
					Dim endPos As Integer = oConString.ToUpper().IndexOf(ResourceStrings.GetString(771860532), startPos)
					If endPos <= 0 Then Throw New ApplicationException(ResourceStrings.GetString(771860556))
					' The name starts 8 characters after startPos and ends before the end marker.
					' For startPos 10 and endPos 30 it is characters 18 to 29, which is 12
					' characters, then trimmed.
					_DbName = oConString.Substring(startPos + 8, (endPos - startPos - 8)).Trim()

					' The uppercase name is the second restriction value, and null values leave
					' the others open.
					oTable = oCon.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, _DbName.ToUpper, Nothing, Nothing})
				Else
					oTable = oCon.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, Nothing})
				End If

				Dim i As Integer
				For i = 0 To oTable.Rows.Count - 1
					' JET Support Include Views so We need to test against Tables only
					If oTable.Rows(i)(ResourceStrings.GetString(771860670)).ToString = ResourceStrings.GetString(771862420) Then
						' Names match regardless of case. An unset _TableName makes ToUpper throw,
						' which the catch handles.
						If _idxMemBase.DB._TableName.ToUpper = oTable.Rows(i)(ResourceStrings.GetString(771860700)).ToString.ToUpper Then
							TableExists = True
							Exit For
						End If
					End If
				Next

				oCon.Close()

			ElseIf _idxMemBase.DB._DbFormat = IdxMem.dbFormat.MYSQL Then
                   ' MySQL follows the same steps as OleDb but reads GetSchema with a
                   ' resource-named collection and compares the type column with a different
                   ' value.
                   _idxMemBase.DataLink.Connect(False) ' Init Connection

                   Dim oCon As MySql.Data.MySqlClient.MySqlConnection = _idxMemBase.DataLink._mySqlConnection
                   oCon.Open()
                   oTable = oCon.GetSchema(ResourceStrings.GetString(771860653))
                   For i As Integer = 0 To oTable.Rows.Count - 1
                       If oTable.Rows(i)(ResourceStrings.GetString(771860670)).ToString = ResourceStrings.GetString(771860687) Then
                           If _idxMemBase.DB._TableName.ToUpper = oTable.Rows(i)(ResourceStrings.GetString(771860700)).ToString.ToUpper Then
                               TableExists = True
                               Exit For
                           End If
                       End If
                   Next

                   oCon.Close()
               End If
		Catch ex As Exception 'Don't Throw Exception
			' With DebugMode off the error is rethrown as an ApplicationException carrying only
			' the message. With it on the error is logged and the result is False.
			If Not _idxMemBase.Debug.DebugMode Then
				Throw New ApplicationException(ex.Message)
			Else
				ErrorLogger.ShowException(ex, String.Empty)
			End If
		End Try
	End Function

End Class
