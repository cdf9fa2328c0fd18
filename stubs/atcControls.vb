' Stand-in for the atcControls library: a grid control that shows a grid source's cell text and
' background colours, and the grid sources that the program calls, written from its calls.
Imports atcUtility

Namespace atcControls

    ''' <summary>Cell text and colours; writing past the last row or column adds rows or columns.</summary>
    Public Class atcGridSource
        Private pValues As New Dictionary(Of String, String)
        Private pColors As New Dictionary(Of String, Drawing.Color)
        Public ColorCells As Boolean
        Public FixedRows As Integer
        Public Rows As Integer
        Public Columns As Integer

        Public Property CellValue(ByVal aRow As Integer, ByVal aColumn As Integer) As String
            Get
                Dim lValue As String = Nothing
                pValues.TryGetValue(aRow & "," & aColumn, lValue)
                Return lValue
            End Get
            Set(ByVal aValue As String)
                pValues(aRow & "," & aColumn) = aValue
                Rows = Math.Max(Rows, aRow + 1)
                Columns = Math.Max(Columns, aColumn + 1)
            End Set
        End Property

        Public Property CellColor(ByVal aRow As Integer, ByVal aColumn As Integer) As Drawing.Color
            Get
                Dim lColor As Drawing.Color = Drawing.SystemColors.Window
                pColors.TryGetValue(aRow & "," & aColumn, lColor)
                Return lColor
            End Get
            Set(ByVal aValue As Drawing.Color)
                pColors(aRow & "," & aColumn) = aValue
            End Set
        End Property
    End Class

    ''' <summary>A grid source showing a table: field names in row 0, record r in row r.</summary>
    Public Class atcGridSourceTable
        Inherits atcGridSource

        Public WriteOnly Property Table As atcTableDelimited
            Set(ByVal aTable As atcTableDelimited)
                For lField As Integer = 1 To aTable.NumFields
                    CellValue(0, lField - 1) = aTable.FieldName(lField)
                Next
                For lRecord As Integer = 1 To aTable.NumRecords
                    aTable.CurrentRecord = lRecord
                    For lField As Integer = 1 To aTable.NumFields
                        CellValue(lRecord, lField - 1) = aTable.Value(lField)
                    Next
                Next
                FixedRows = 1
            End Set
        End Property
    End Class

    Public Class atcGrid
        Inherits UserControl

        Private pView As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .RowHeadersVisible = False, .ColumnHeadersVisible = False}
        Public Source As atcGridSource
        ''' <summary>
        ''' These appearance settings are stored but never used in this stub. In the library's grid
        ''' they govern scrolling, cell colour and grid lines.
        ''' </summary>
        Public AllowHorizontalScrolling As Boolean = True
        Public AllowNewValidValues As Boolean
        Public CellBackColor As Drawing.Color
        Public Fixed3D As Boolean
        Public LineColor As Drawing.Color
        Public LineWidth As Single

        Public Sub New()
            Controls.Add(pView)
        End Sub

        Public Sub Initialize(ByVal aSource As atcGridSource)
            Source = aSource
            pView.Rows.Clear()
            pView.ColumnCount = aSource.Columns
            For lRow As Integer = 0 To aSource.Rows - 1
                Dim lIndex As Integer = pView.Rows.Add()
                For lColumn As Integer = 0 To aSource.Columns - 1
                    With pView.Rows(lIndex).Cells(lColumn)
                        .Value = aSource.CellValue(lRow, lColumn)
                        If lRow < aSource.FixedRows Then
                            .Style.BackColor = Drawing.SystemColors.Control
                        ElseIf aSource.ColorCells Then
                            .Style.BackColor = aSource.CellColor(lRow, lColumn)
                        End If
                    End With
                Next
            Next
            pView.ClearSelection()
        End Sub

        ''' <summary>
        ''' This stub ignores both arguments and sizes every column to its contents. In the library,
        ''' the columns are fitted to aTotalWidth.
        ''' </summary>
        Public Sub SizeAllColumnsToContents(Optional ByVal aTotalWidth As Integer = 0, Optional ByVal aShrinkToTotalWidth As Boolean = True)
            pView.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
        End Sub
    End Class
End Namespace
