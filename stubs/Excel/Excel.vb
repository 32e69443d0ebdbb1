' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): only what connect.vb calls,
' early or late bound, over one sheet held in memory at Excel's size. Cells hold text as typed; a
' formula is kept as its text and not calculated. The host program is stubs/ExcelHost.
Imports System.Collections.Generic

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    Public Class Application
        Friend ReadOnly Cells_ As New Dictionary(Of Long, String)
        Private _Selection As Range
        Private _Interactive As Boolean = True

        Public Event WorkbookBeforeClose(ByVal Wb As Object, ByRef Cancel As Boolean)

        Public Sub New()
            _Selection = New Range(Me, 1, 1, 1, 1, 0)
        End Sub

        Public ReadOnly Property Version As String
            Get
                ' The version is fixed at "16.0", whatever Excel is installed, where Excel reports
                ' its own version.
                Return "16.0"
            End Get
        End Property

        Public Property Interactive As Boolean
            Get
                Return _Interactive
            End Get
            Set(ByVal value As Boolean)
                _Interactive = value
            End Set
        End Property

        Public Property ScreenUpdating As Boolean = True

        Public Property Selection As Object
            Get
                Return _Selection
            End Get
            Set(ByVal value As Object)
                ' Excel's Application.Selection is read-only and changes only through
                ' Range.Select. This stub also lets it be set, and anything that is not a Range
                ' fails the cast.
                _Selection = CType(value, Range)
            End Set
        End Property

        Public ReadOnly Property ActiveSheet As Worksheet
            Get
                Return New Worksheet(Me)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, Worksheet.MaxRows, Worksheet.MaxColumns, 0)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return Cells.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return Cells.Columns
            End Get
        End Property

        Public Function Range(ByVal Cell1 As Object, Optional ByVal Cell2 As Object = Nothing) As Range
            ' Only Range arguments work here. An address string such as "A1", which Excel accepts,
            ' fails the cast.
            Dim r1 As Range = CType(Cell1, Range)
            Dim r2 As Range = If(Cell2 Is Nothing, r1, CType(Cell2, Range))
            Return New Range(Me, Math.Min(r1.Row, r2.Row), Math.Min(r1.Column, r2.Column), _
                             Math.Max(r1.LastRow, r2.LastRow), Math.Max(r1.LastColumn, r2.LastColumn), 0)
        End Function

        ''' <summary>Raises WorkbookBeforeClose, as Excel does when the user closes the workbook.</summary>
        Public Function CloseWorkbook() As Boolean
            Dim bCancel As Boolean = False
            RaiseEvent WorkbookBeforeClose(Nothing, bCancel)
            If Not bCancel Then Cells_.Clear()
            Return Not bCancel
        End Function

        Friend Function GetCell(ByVal iRow As Long, ByVal iCol As Long) As String
            Dim s As String = Nothing
            Cells_.TryGetValue(Key(iRow, iCol), s)
            Return s
        End Function

        Friend Sub SetCell(ByVal iRow As Long, ByVal iCol As Long, ByVal s As String)
            If String.IsNullOrEmpty(s) Then
                Cells_.Remove(Key(iRow, iCol))
            Else
                Cells_(Key(iRow, iCol)) = s
            End If
        End Sub

        Friend Function IsEmpty(ByVal iRow As Long, ByVal iCol As Long) As Boolean
            Return Not Cells_.ContainsKey(Key(iRow, iCol))
        End Function

        Private Shared Function Key(ByVal iRow As Long, ByVal iCol As Long) As Long
            Return (iRow - 1) * Worksheet.MaxColumns + (iCol - 1)
        End Function
    End Class

    Public Class Worksheet
        Public Const MaxRows As Long = 1048576
        Public Const MaxColumns As Long = 16384
        Private ReadOnly oApp As Application

        Friend Sub New(ByVal app As Application)
            oApp = app
        End Sub

        Public ReadOnly Property Rows As Range
            Get
                Return oApp.Rows
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return oApp.Columns
            End Get
        End Property

        ''' <summary>The smallest block that holds every non-empty cell; A1 on an empty sheet.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                If oApp.Cells_.Count = 0 Then Return New Range(oApp, 1, 1, 1, 1, 0)
                Dim r1 As Long = Long.MaxValue, c1 As Long = Long.MaxValue, r2 As Long = 0, c2 As Long = 0
                For Each k As Long In oApp.Cells_.Keys
                    Dim r As Long = k \ MaxColumns + 1, c As Long = k Mod MaxColumns + 1
                    r1 = Math.Min(r1, r) : r2 = Math.Max(r2, r)
                    c1 = Math.Min(c1, c) : c2 = Math.Max(c2, c)
                Next
                Return New Range(oApp, r1, c1, r2, c2, 0)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A block of cells. iKind says what Count counts: 0 cells, 1 rows, 2 columns (Range.Rows and
    ''' Range.Columns give the same block counted by rows or by columns).
    ''' </summary>
    Public Class Range
        Implements IEnumerable

        Private ReadOnly oApp As Application
        Private ReadOnly iKind As Integer
        Private ReadOnly r1 As Long, c1 As Long
        Friend ReadOnly LastRow As Long, LastColumn As Long

        Friend Sub New(ByVal app As Application, ByVal row1 As Long, ByVal col1 As Long, ByVal row2 As Long, ByVal col2 As Long, ByVal kind As Integer)
            oApp = app
            r1 = row1 : c1 = col1 : LastRow = row2 : LastColumn = col2 : iKind = kind
        End Sub

        Public ReadOnly Property Row As Long
            Get
                Return r1
            End Get
        End Property

        Public ReadOnly Property Column As Long
            Get
                Return c1
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(oApp, r1, c1, LastRow, LastColumn, 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(oApp, r1, c1, LastRow, LastColumn, 2)
            End Get
        End Property

        Public ReadOnly Property Count As Long
            Get
                Select Case iKind
                    Case 1 : Return LastRow - r1 + 1
                    Case 2 : Return LastColumn - c1 + 1
                    Case Else : Return (LastRow - r1 + 1) * (LastColumn - c1 + 1)
                End Select
            End Get
        End Property

        ''' <summary>The cell at (RowIndex, ColumnIndex), counted from this block's top-left cell.</summary>
        Default Public ReadOnly Property Item(ByVal RowIndex As Object, ByVal ColumnIndex As Object) As Object
            Get
                Dim r As Long = r1 + CLng(RowIndex) - 1, c As Long = c1 + CLng(ColumnIndex) - 1
                Return New Range(oApp, r, c, r, c, 0)
            End Get
        End Property

        ''' <summary>The top-left cell's value: Nothing when empty, a Double for a number, else the text.</summary>
        Public Property Value As Object
            Get
                ' Only the top-left cell is read, where Excel gives a two-dimensional array for a
                ' block of several cells. A formula comes back as its text, not as its calculated
                ' result.
                Dim s As String = oApp.GetCell(r1, c1)
                Dim d As Double
                If s Is Nothing Then Return Nothing
                If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
                Return s
            End Get
            Set(ByVal value As Object)
                SetAll(If(value Is Nothing, Nothing, Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
            End Set
        End Property

        Public Property Formula As Object
            Get
                Return If(oApp.GetCell(r1, c1), String.Empty)
            End Get
            Set(ByVal value As Object)
                SetAll(If(value Is Nothing, Nothing, value.ToString))
            End Set
        End Property

        Private Sub SetAll(ByVal s As String)
            For r As Long = r1 To LastRow
                For c As Long = c1 To LastColumn
                    oApp.SetCell(r, c, s)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Ctrl+Arrow from the top-left cell: to the edge of its data block, or on to the next
        ''' non-empty cell, or to the edge of the sheet.
        ''' </summary>
        Public Function [End](ByVal Direction As XlDirection) As Range
            Dim dr As Long = 0, dc As Long = 0
            Select Case Direction
                Case XlDirection.xlDown : dr = 1
                Case XlDirection.xlUp : dr = -1
                Case XlDirection.xlToRight : dc = 1
                Case XlDirection.xlToLeft : dc = -1
            End Select
            Dim r As Long = r1, c As Long = c1
            If Not oApp.IsEmpty(r, c) AndAlso Inside(r + dr, c + dc) AndAlso Not oApp.IsEmpty(r + dr, c + dc) Then
                While Inside(r + dr, c + dc) AndAlso Not oApp.IsEmpty(r + dr, c + dc)
                    r += dr : c += dc
                End While
            Else
                Do While Inside(r + dr, c + dc)
                    r += dr : c += dc
                    If Not oApp.IsEmpty(r, c) Then Exit Do
                Loop
            End If
            Return New Range(oApp, r, c, r, c, 0)
        End Function

        Private Shared Function Inside(ByVal r As Long, ByVal c As Long) As Boolean
            Return r >= 1 And r <= Worksheet.MaxRows And c >= 1 And c <= Worksheet.MaxColumns
        End Function

        Public Sub [Select]()
            oApp.Selection = Me
        End Sub

        ''' <summary>The cells of the block, row by row.</summary>
        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            ' Every block is walked cell by cell, even one from Rows or Columns, which Excel walks
            ' one row or one column at a time.
            For r As Long = r1 To LastRow
                For c As Long = c1 To LastColumn
                    Yield New Range(oApp, r, c, r, c, 0)
                Next
            Next
        End Function
    End Class
End Namespace
