' Stand-in for the host program's EDD file loaders (namespace EarthSoft.EDP.IO), which can't be had.
' Each loader wraps the tables it fills in InitializeLoad/FinalizeLoad and returns whether rows
' came in. Workbooks are read with ExcelDataReader; Access files can't be read here.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports ExcelDataReader
Imports Microsoft.VisualBasic.FileIO

Namespace EarthSoft.EDP.IO

    Public Class TextFile
        ''' <summary>Every line is a row, comment lines too, its fields by column position.</summary>
        Public Shared Function LoadFile(fileName As String, table As EddTable, Optional delimiter As Char = ControlChars.Tab, Optional qualifier As Char = Nothing) As Boolean
            Using reader As New StreamReader(fileName)
                Return LoadText(reader, table, delimiter, qualifier)
            End Using
        End Function

        Friend Shared Function LoadText(reader As TextReader, table As EddTable, delimiter As Char, qualifier As Char) As Boolean
            Dim rows As New List(Of String())
            Using parser As New TextFieldParser(reader)
                parser.SetDelimiters(delimiter.ToString)
                parser.HasFieldsEnclosedInQuotes = qualifier <> Nothing
                parser.TrimWhiteSpace = False
                While Not parser.EndOfData
                    rows.Add(parser.ReadFields())
                End While
            End Using
            Return Load(table, rows)
        End Function

        Friend Shared Function Load(table As EddTable, rows As IEnumerable(Of IList(Of String))) As Boolean
            Dim count As Integer = table.Rows.Count
            table.InitializeLoad()
            For Each values As IList(Of String) In rows
                table.Rows.Add(Enumerable.Range(0, table.Columns.Count).Select(
                    Function(i) If(i < values.Count AndAlso Not String.IsNullOrEmpty(values(i)), CObj(values(i)), DBNull.Value)).ToArray())
            Next
            table.FinalizeLoad()
            Return table.Rows.Count > count
        End Function
    End Class

    Public Class ZipFile
        ''' <summary>Each entry named after a table (TableName.txt) is loaded as tab-delimited
        ''' text; other entries, such as the signature, are skipped.</summary>
        Public Shared Function LoadFile(fileName As String, Efd As EddFormatDefinition) As Boolean
            Dim loaded As Boolean = False
            Using archive As New ZipArchive(File.OpenRead(fileName))
                For Each entry As ZipArchiveEntry In archive.Entries
                    Dim tableName As String = Path.GetFileNameWithoutExtension(entry.Name)
                    If Efd.Tables.Contains(tableName) Then
                        Using reader As New StreamReader(entry.Open())
                            loaded = TextFile.LoadText(reader, Efd.GetTable(tableName), ControlChars.Tab, Nothing) Or loaded
                        End Using
                    End If
                Next
            End Using
            Return loaded
        End Function
    End Class

    Public Class XmlFile
        ''' <summary>Rows by table element under the root, values by column element.</summary>
        Public Shared Function LoadFile(fileName As String, Efd As EddFormatDefinition) As Boolean
            Dim document As New XmlDocument()
            document.Load(fileName)
            Dim loaded As Boolean = False
            For Each group As IGrouping(Of String, XmlElement) In document.DocumentElement.ChildNodes.OfType(Of XmlElement).GroupBy(Function(e) e.LocalName)
                If Not Efd.Tables.Contains(group.Key) Then Continue For
                Dim table As EddTable = Efd.GetTable(group.Key)
                loaded = TextFile.Load(table, group.Select(Function(e) CType(table.Columns.Cast(Of DataColumn).Select(Function(c) e(c.ColumnName)?.InnerText).ToList(), IList(Of String)))) Or loaded
            Next
            Return loaded
        End Function
    End Class

    Public Class ExcelFile
        ''' <summary>A sheet per table, its first row the column names.</summary>
        Public Shared Function LoadWorkbook(fileName As String, Efd As EddFormatDefinition) As Boolean
            Dim loaded As Boolean = False
            For Each sheet As DataTable In ImportWorkbook(fileName).Tables
                If Not Efd.Tables.Contains(sheet.TableName) OrElse sheet.Rows.Count = 0 Then Continue For
                Dim table As EddTable = Efd.GetTable(sheet.TableName)
                Dim header As List(Of String) = sheet.Rows(0).ItemArray.Select(Function(v) v.ToString).ToList()
                loaded = TextFile.Load(table, sheet.Rows.Cast(Of DataRow).Skip(1).Select(
                    Function(r) CType(table.Columns.Cast(Of DataColumn).Select(Function(c) If(header.Contains(c.ColumnName), r(header.IndexOf(c.ColumnName)).ToString, Nothing)).ToList(), IList(Of String)))) Or loaded
            Next
            Return loaded
        End Function

        ''' <summary>Each sheet as it stands: the first row included as data, blank cells DBNull.</summary>
        Public Shared Function ImportWorkbook(fileName As String) As DataSet
            Dim workbook As New DataSet()
            Using stream As FileStream = File.OpenRead(fileName), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Do
                    Dim sheet As DataTable = workbook.Tables.Add(reader.Name)
                    While reader.Read()
                        While sheet.Columns.Count < reader.FieldCount
                            sheet.Columns.Add("Column" & sheet.Columns.Count, GetType(Object))
                        End While
                        sheet.Rows.Add(Enumerable.Range(0, reader.FieldCount).Select(
                            Function(i) If(reader.IsDBNull(i) OrElse reader.GetValue(i).ToString.Length = 0, DBNull.Value, reader.GetValue(i))).ToArray())
                    End While
                Loop While reader.NextResult()
            End Using
            Return workbook
        End Function
    End Class

    ''' <summary>Plain stand-in: Access databases can't be read here.</summary>
    Public Class MdbFile
        Public Shared Function LoadDatabase(fileName As String, Efd As EddFormatDefinition) As Boolean
            Global.EarthSoft.Common.Message.Show(String.Format("{0}: Access databases (.mdb) can't be read here.", Path.GetFileName(fileName)),
                Global.EarthSoft.Common.Message.Type.Information, "", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxDefaultButton.Button1)
            Return False
        End Function
    End Class

End Namespace
