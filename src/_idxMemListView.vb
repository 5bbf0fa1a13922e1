' Declares the shared state of the list view wrapper for an IdxMem table and connects it to a
' WinForms ListView. SetListView stores the control and hooks its column width and column click
' events. After that, RebuildListView fills the control, and OnColumnClick sorts it through
' IdxMemColumnSortClass using the data type kept on each ListColumnHeader. The fields declared
' here are used across the class: _indexColumn and _rowIndexMap tie rows to records, _isStale
' blocks the lookups, and _idxMemHandlingEvent is raised around most operations.
Imports System.ComponentModel
Imports System.Windows.Forms

Partial Public Class _idxMemListView
    ''' <summary>
    ''' Set to True while most members run and back to False afterwards; exposed through
    ''' idxMemHandlingEvent.
    ''' </summary>
    Protected _idxMemHandlingEvent As Boolean = False
    Protected ListViewControl As System.Windows.Forms.ListView
    ''' <summary>
    ''' Position of the trailing column that holds each row's record index; set by RebuildListView.
    ''' </summary>
    Friend _indexColumn As Integer = 0
    ''' <summary>
    ''' Width the index column is held at whenever it is resized.
    ''' </summary>
    Friend _indexColumnWidth As Integer = 0
    Friend _ready As Boolean = False
    ''' <summary>
    ''' Lookup and selection members throw while this is True; loads, clears and syncs set it to
    ''' False.
    ''' </summary>
    Friend _isStale As Boolean = False
    Public Setup As _idxMemLVSetup
    ''' <summary>
    ''' Maps record index to row position as built by RebuildListView, with -1 for records that got
    ''' no row.
    ''' </summary>
    Friend _rowIndexMap As _idxMemSet
    Private idx As IdxMem

    Friend Sub New(ByVal Parent As IdxMem)
        Try
            idx = Parent
            Setup = New _idxMemLVSetup(Parent)
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    Public ReadOnly Property MyListview() As System.Windows.Forms.ListView
        Get
            Try
                Return ListViewControl
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
            Return ListViewControl
        End Get
    End Property

    Public Property idxMemHandlingEvent() As Boolean
        Get
            Try
                Return _idxMemHandlingEvent
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal Value As Boolean)
            Try
                _idxMemHandlingEvent = Value
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Set
    End Property

    Private _ContextMenu As System.Windows.Forms.ContextMenuStrip = Nothing
    ''' <summary>
    ''' PostRunListView enables this menu only when the list has rows.
    ''' </summary>
    Public Property ContextMenu() As System.Windows.Forms.ContextMenuStrip
        Get
            Try
                _idxMemHandlingEvent = True
                Dim rtnValue As System.Windows.Forms.ContextMenuStrip = _ContextMenu
                _idxMemHandlingEvent = False
                Return rtnValue
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Get
        Set(ByVal value As System.Windows.Forms.ContextMenuStrip)
            Try
                _idxMemHandlingEvent = True
                _ContextMenu = value
                _idxMemHandlingEvent = False
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Hands the caller's list view to this table and registers the column width and column
    ''' click handlers.
    ''' </summary>
    Public Sub SetListView(ByVal ExternalListView As System.Windows.Forms.ListView)
        Try
            ' CheckPreconditions tests for this stored control, and loads fill it.
            ListViewControl = ExternalListView
            AddHandler ListViewControl.ColumnWidthChanging, AddressOf OnColumnWidthChanging
            AddHandler ListViewControl.ColumnClick, AddressOf OnColumnClick
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Sorts the rows by the clicked column as its type orders them, the order toggled on each
    ''' click.
    ''' </summary>
    Friend Sub OnColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs)
        Try
            ' The cast needs a ListColumnHeader, which RebuildListView creates for every column;
            ' any other header type throws and is reported.
            Dim header As ListColumnHeader = CType(ListViewControl.Columns(e.Column), ListColumnHeader)
            header._sortOrder = ErrorLogger.ToggleSortOrder(header._sortOrder)
            Dim sorter As New IdxMemColumnSortClass(idx)
            sorter._sortedListView = ListViewControl
            sorter._colNo = e.Column
            sorter._dataType = header._dataType
            sorter._sortOrder = header._sortOrder
            ' Assigning the sorter sorts the rows at once; RebuildListView sets it back to Nothing
            ' before adding rows.
            ListViewControl.ListViewItemSorter = sorter
        Catch ex As Exception
            ErrorLogger.ShowException(ex, String.Empty)
        End Try
    End Sub

    ''' <summary>
    ''' Writing True makes the next GetSelectedIndexes start at the first selected row.
    ''' </summary>
    Friend WriteOnly Property ResetSearchPosition() As Boolean
        Set(ByVal value As Boolean)
            If value Then _SelectedIndex = 0
        End Set
    End Property

    ''' <summary>
    ''' Reads or sets the check box of row ListViewItemNumber. A bad row number is reported, and the
    ''' getter then returns False.
    ''' </summary>
    Default Public Property Checked(ByVal ListViewItemNumber As Integer) As Boolean
        Get
            Try
                _idxMemHandlingEvent = True
                Return MyListview.Items(ListViewItemNumber).Checked
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            Finally
                _idxMemHandlingEvent = False
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                _idxMemHandlingEvent = True
                MyListview.Items(ListViewItemNumber).Checked = value
            Catch ex As Exception
                ErrorLogger.ShowException(ex, String.Empty)
            Finally
                _idxMemHandlingEvent = False
            End Try
        End Set
    End Property

End Class
