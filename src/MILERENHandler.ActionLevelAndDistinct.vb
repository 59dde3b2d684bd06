' Part of a custom EDD handler that prepares imported tables. It holds a small code-and-location
' pair, a routine that fills SYS_SAMPLE_CODE cells, and a distinct-row selector.
' CreateSysSampleCode treats the table's first row as the header, finds columns by their names
' there, then rewrites the code cells of qualifying rows. SelectDistinct sorts the source rows by
' the key fields and keeps a row only when its keys differ from the last kept row, tracked in an
' array shared with its three helpers.
#Region "Required Namespace Imports"

Imports EarthSoft.Common
Imports EarthSoft.Common.AttributeHandling
Imports EarthSoft.Common.ExtensionMethods
Imports EarthSoft.EDP
Imports EarthSoft.EDP.EXCEPTIONS
Imports EarthSoft.EDP.Utility
Imports EarthSoft.EDP.Utility.Gui


#End Region

Partial Public Class MILERENHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Pairs a code with an optional location; the code is fixed when the object is built, while
    ''' the location can be set later.
    ''' </summary>
    Private Class ActionLevel
        Public Sub New(ByVal code As String)
            Me.m_code = code
        End Sub

        Public Sub New(ByVal code As String, ByVal location As String)
            Me.m_code = code
            Me.m_location = location
        End Sub

        Public ReadOnly Property Code() As String
            Get
                Return Me.m_code
            End Get
        End Property

        Public Property Location() As String
            Get
                Return Me.m_location
            End Get
            Set(ByVal value As String)
                Me.m_location = value
            End Set
        End Property

        Private m_code As String
        Private m_location As String
    End Class

#Region "Import Methods"

    ''' <summary>
    ''' 如果資料表欄位中沒有出現 SAMPLE_SOURCE 或 SYS_SAMPLE_CODE 欄位，則不進行產生。
    ''' 如果 SAMPLE_SOURCE 為 LAB 或 SYS_SAMPLE_CODE 為空值，則自動用 SAMPLE_NAME、SAMPLE_DATE、SAMPLE_MATRIX_CODE 組成 SYS_SAMPLE_CODE，即：
    '''   組成規則：SYS_SAMPLE_CODE=[SAMPLE_NAME]_[SAMPLE_DATE]_[SAMPLE_MATRIX_CODE]
    ''' </summary>
    ''' <param name="table"></param>
    Private Sub CreateSysSampleCode(ByVal table As DataTable)
        Dim sampleSourceColIdx As Integer = -1
        Dim sampleDateColIdx As Integer = -1
        Dim sampleMatrixColIdx As Integer = -1
        Dim sampleNameColIdx As Integer = -1
        Dim sysCodeColIdxes As New List(Of Integer)
        Try
            '依據檔案欄位定位 SYS_SAMPLE_CODE 所在的位置們(可能有多個)，以及其他欄位的位置。
            For iCol As Integer = 0 To table.Columns.Count - 1 Step 1
                ' Column names come from the first data row, not from DataColumn names. An empty
                ' table throws here, and the empty Catch turns that into doing nothing.
                Dim colName As String = table.Rows(0)(iCol).ToString.ToLower
                If colName = "sys_sample_code" Then
                    ' Every column headed SYS_SAMPLE_CODE is collected. For the other names, only
                    ' the first matching column counts.
                    sysCodeColIdxes.Add(iCol)
                ElseIf colName = "sample_source" AndAlso sampleSourceColIdx < 0 Then
                    sampleSourceColIdx = iCol
                ElseIf colName = "sample_date" AndAlso sampleDateColIdx < 0 Then
                    sampleDateColIdx = iCol
                ElseIf colName = "sample_matrix_code" AndAlso sampleMatrixColIdx < 0 Then
                    sampleMatrixColIdx = iCol
                ElseIf colName = "sample_name" AndAlso sampleNameColIdx < 0 Then
                    sampleNameColIdx = iCol
                End If
            Next

            '如果沒有 SAMPLE_SOURCE 或 SYS_SAMPLE_CODE 欄位，即可不作任何動作。
            If sampleSourceColIdx < 0 OrElse sysCodeColIdxes.Count = 0 Then
                Exit Sub
            End If

            ' These stay empty when their column is absent, so that part of the code is blank,
            ' e.g. "MW-1__WG".
            Dim sampleDate As String = String.Empty
            Dim sampleName As String = String.Empty
            Dim sampleMatrix As String = String.Empty
            '針對資料中每一筆資料
            '如果 SAMPLE_SOURCE 為 LAB 或 SYS_SAMPLE_CODE 為空值，則自動用 SAMPLE_NAME、SAMPLE_DATE、SAMPLE_MATRIX_CODE 組成 SYS_SAMPLE_CODE，即：
            '   組成規則：SYS_SAMPLE_CODE=[SAMPLE_NAME]_[SAMPLE_DATE]_[SAMPLE_MATRIX_CODE]
            For Each row As DataRow In table.Rows
                ' Only the first SYS_SAMPLE_CODE column is tested for emptiness, yet every
                ' collected column is overwritten.
                If (sampleSourceColIdx >= 0 AndAlso row(sampleSourceColIdx).ToString.ToUpper = "LAB") OrElse row(sysCodeColIdxes(0)).ToString = String.Empty Then
                    If sampleDateColIdx >= 0 Then
                        sampleDate = row(sampleDateColIdx).ToString
                    End If
                    If sampleMatrixColIdx >= 0 Then
                        sampleMatrix = row(sampleMatrixColIdx).ToString
                    End If

                    If sampleNameColIdx >= 0 Then
                        sampleName = row(sampleNameColIdx).ToString
                    End If

                    Dim parsedDate As DateTime
                    ' A parseable date is reformatted with the current culture's short date
                    ' pattern. Otherwise the raw text is used, e.g. name MW-1, date "N/A", matrix
                    ' WG gives "MW-1_N/A_WG".
                    If Date.TryParse(sampleDate, parsedDate) Then
                        For Each iCol As Integer In sysCodeColIdxes
                            row(iCol) = String.Format("{0}_{1}_{2}", sampleName, parsedDate.ToString("d"), sampleMatrix)
                        Next
                    Else
                        For Each iCol As Integer In sysCodeColIdxes
                            row(iCol) = String.Format("{0}_{1}_{2}", sampleName, sampleDate, sampleMatrix)
                        Next
                    End If

                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function SelectDistinct(ByVal SourceTable As DataTable, ByVal ParamArray FieldNames() As String) As DataTable
        If FieldNames Is Nothing OrElse FieldNames.Length = 0 Then
            ' An empty field list is rejected the same way as a null one.
            Throw New ArgumentNullException("FieldNames")
        End If

        ' Starts as all Nothing, so the first sorted row never matches and is always kept.
        Dim lastValues(FieldNames.Length - 1) As Object
        Dim newTable As DataTable = New DataTable

        ' The result gets every source column, not just the key fields.
        For Each Field As DataColumn In SourceTable.Columns
            newTable.Columns.Add(Field.ColumnName, SourceTable.Columns(Field.ColumnName).DataType)
        Next

        Dim Row As DataRow
        ' The empty filter selects all rows, sorted ascending by the key fields, so duplicates sit
        ' next to each other. Only the first row of each run is copied.
        For Each Row In SourceTable.Select("", String.Join(", ", FieldNames))
            If Not fieldValuesAreEqual(lastValues, Row, FieldNames) Then
                newTable.Rows.Add(createRowClone(Row, newTable.NewRow(), SourceTable))
                setLastValues(lastValues, Row, FieldNames)
            End If
        Next

        Return newTable
    End Function

    Private Shared Function fieldValuesAreEqual(ByVal lastValues() As Object, ByVal currentRow As DataRow, ByVal fieldNames() As String) As Boolean
        Dim areEqual As Boolean = True

        For i As Integer = 0 To fieldNames.Length - 1
            ' Object.Equals compares type and value, so a boxed Integer 1 does not equal a Long 1.
            ' Two DBNull values compare equal.
            If lastValues(i) Is Nothing OrElse Not lastValues(i).Equals(currentRow(fieldNames(i))) Then
                areEqual = False
                Exit For
            End If
        Next

        Return areEqual
    End Function

    Private Shared Function createRowClone(ByVal sourceRow As DataRow, ByVal newRow As DataRow, ByVal table As DataTable) As DataRow
        For Each Field As DataColumn In table.Columns
            ' Copies by column name, so newRow's table needs columns with the same names as the
            ' source.
            newRow(Field.ColumnName) = sourceRow(Field.ColumnName)
        Next

        Return newRow
    End Function

    Private Shared Sub setLastValues(ByVal lastValues() As Object, ByVal sourceRow As DataRow, ByVal fieldNames() As String)
        For i As Integer = 0 To fieldNames.Length - 1
            ' Records the keys of the row just kept, for the next comparison.
            lastValues(i) = sourceRow(fieldNames(i))
        Next
    End Sub

#End Region

End Class
