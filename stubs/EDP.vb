' Stand-in for the host program's EDD library (namespace EarthSoft.EDP), which can't be had: the
' format definition loaded from its XML Schema, its tables, columns, lookups and relations, the
' error store and the custom handler's base class. Written from the calls that src/ makes.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Xml.Schema

Namespace EarthSoft.EDP

    Public Enum EddErrors
        ERR01 = 1
        ERR02
        ERR03
        ERR04
        ERR05
        ERR06
        ERR07
        ERR08
        ERR09
        ERR10
        ERR11
        ERR12
        OutOfRange_Result
        BLANK_NOT_EMPTY
        ERR15
        ActionLevelScreening
        NotInLookup = 69
        MatchesParentFromOtherTables = 101
        MissingRequiredColumnValue
        InvalidDateSequence
        MissingRelatedRows
        RequiredField
        DataValueOutOfRange
        RecommendedField
    End Enum

    Public Class EddError
        Public Enum ErrorStatus
            [ON]
            OFF
        End Enum

        Private ReadOnly statuses As New Dictionary(Of EddErrors, ErrorStatus)

        Public Sub SetStatus(code As EddErrors, status As ErrorStatus)
            statuses(code) = status
        End Sub

        Public Function GetStatus(code As EddErrors) As ErrorStatus
            Dim status As ErrorStatus = ErrorStatus.ON
            statuses.TryGetValue(code, status)
            Return status
        End Function
    End Class

    ''' <summary>The base of a format's custom handler. The error store lists, per row, each code
    ''' with the column it is on ("" for the row itself).</summary>
    Public MustInherit Class EddCustomHandler
        Protected _Err As EddError
        Public CommentIndicator As String() = {}
        Public ReadOnly Errors As New Dictionary(Of DataRow, HashSet(Of Tuple(Of String, EddErrors)))

        Public Overridable Property Err As EddError
            Get
                Return _Err
            End Get
            Set(value As EddError)
                _Err = value
            End Set
        End Property

        Public Overridable Function ErrorMessage(err As EddErrors) As String
            Select Case err
                Case EddErrors.ActionLevelScreening
                    Return "Warning: consecutive results are within the action level."
                Case EddErrors.NotInLookup
                    Return "The value is not in the list of valid values."
                Case EddErrors.MatchesParentFromOtherTables
                    Return "No matching parent row in the related table."
                Case EddErrors.MissingRequiredColumnValue
                    Return "The value is not allowed with the related columns."
                Case EddErrors.InvalidDateSequence
                    Return "The date cannot precede the sample date."
                Case EddErrors.MissingRelatedRows
                    Return "The row has no related rows."
                Case EddErrors.RequiredField
                    Return "The field is required."
                Case EddErrors.DataValueOutOfRange
                    Return "Warning: the value is outside its warning level."
                Case EddErrors.RecommendedField
                    Return "Warning: the field is recommended."
                Case Else
                    Return String.Format("Error {0}.", CInt(err))
            End Select
        End Function

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        Public Overridable ReadOnly Property edpSubmit_Url As String
            Get
                Return String.Empty
            End Get
        End Property

        Public ReadOnly Property edpSubmit As Global.EarthSoft.enterprise.earthsoft.com.edpSubmit
            Get
                Return New Global.EarthSoft.enterprise.earthsoft.com.edpSubmit With {.Url = edpSubmit_Url}
            End Get
        End Property

        Public Overridable Sub Grid_BeforeCellListDropDown(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Sub Grid_AfterCellUpdate(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Sub Grid_ClickCellButton(sender As Object, e As Object, edp As Object)
        End Sub

        Public Overridable Function PopulatePreSamplingEdd(Efd As EddFormatDefinition, Pkg As EddPackage, TaskCode As String, FieldOrLab As String) As String
            Return String.Empty
        End Function

        Public Overridable Sub SetupOpenFileDialog(dialog As Object, FormatName As String)
        End Sub

        Public Overridable Function Open(filename As String, ByRef Efd As EddFormatDefinition, Optional tablename As String = "") As Boolean
            Return IO.TextFile.LoadFile(filename, Efd.GetTable(tablename))
        End Function

        Public Sub AddError(row As DataRow, code As EddErrors)
            AddError(row, Nothing, code)
        End Sub

        Public Sub AddError(row As DataRow, column As DataColumn, code As EddErrors)
            If _Err IsNot Nothing AndAlso _Err.GetStatus(code) = EddError.ErrorStatus.OFF Then Return
            Dim codes As HashSet(Of Tuple(Of String, EddErrors)) = Nothing
            If Not Errors.TryGetValue(row, codes) Then
                codes = New HashSet(Of Tuple(Of String, EddErrors))
                Errors.Add(row, codes)
            End If
            codes.Add(ErrorKey(column, code))
        End Sub

        Public Sub RemoveError(row As DataRow, code As EddErrors)
            RemoveError(row, Nothing, code)
        End Sub

        Public Sub RemoveError(row As DataRow, column As DataColumn, code As EddErrors)
            Dim codes As HashSet(Of Tuple(Of String, EddErrors)) = Nothing
            If Errors.TryGetValue(row, codes) Then codes.Remove(ErrorKey(column, code))
        End Sub

        Private Shared Function ErrorKey(column As DataColumn, code As EddErrors) As Tuple(Of String, EddErrors)
            Return Tuple.Create(If(column Is Nothing, String.Empty, column.ColumnName), code)
        End Function

        ''' <summary>The sample_id of the row's sys_sample_code in dt_sample of the target row's
        ''' data set.</summary>
        Public Function GetSampleId(eddRow As DataRow, targetRow As DataRow) As Integer
            Dim filter As String = String.Format("sys_sample_code = '{0}'", eddRow("sys_sample_code").ToString.Replace("'", "''"))
            Return CInt(targetRow.Table.DataSet.Tables("dt_sample").Select(filter)(0)("sample_id"))
        End Function
    End Class

    ''' <summary>A format loaded from its XML Schema in DataSet shape: the root element's children
    ''' are the tables, their children the text columns; each xs:keyref becomes a relation of the
    ''' same name, and a column typed with an enumeration gets a lookup of it.</summary>
    Public Class EddFormatDefinition
        Inherits DataSet

        Public ReadOnly Property Schema As XmlSchema
        Public package As New EddPackage
        Public CustomHandler As EddCustomHandler

        Public Sub New(fileName As String)
            Using reader As XmlReader = XmlReader.Create(Path.GetFullPath(fileName))
                Schema = XmlSchema.Read(reader, Nothing)
            End Using
            Dim schemas As New XmlSchemaSet()
            schemas.Add(Schema)
            schemas.Compile()

            Dim root As XmlSchemaElement = Schema.Elements.Values.Cast(Of XmlSchemaElement).First()
            DataSetName = root.Name
            For Each tableElement As XmlSchemaElement In Particles(root)
                Dim table As New EddTable(tableElement.Name)
                For Each columnElement As XmlSchemaElement In Particles(tableElement)
                    Dim column As New EddColumn(columnElement.Name)
                    Dim type As XmlSchemaSimpleType = TryCast(schemas.GlobalTypes(columnElement.SchemaTypeName), XmlSchemaSimpleType)
                    If type IsNot Nothing Then column.Lookup = NewLookup(type, column.ColumnName)
                    table.Columns.Add(column)
                Next
                Tables.Add(table)
            Next

            Dim keys As New Dictionary(Of String, DataColumn())
            For Each constraint As XmlSchemaIdentityConstraint In root.Constraints
                Dim table As DataTable = Tables(constraint.Selector.XPath.Split("/"c).Last())
                Dim columns As DataColumn() = constraint.Fields.Cast(Of XmlSchemaXPath).Select(Function(f) table.Columns(f.XPath)).ToArray()
                Dim keyref As XmlSchemaKeyref = TryCast(constraint, XmlSchemaKeyref)
                If keyref Is Nothing Then
                    keys(constraint.Name) = columns
                Else
                    Dim parentColumns As DataColumn() = keys(keyref.Refer.Name)
                    Dim relation As New EddRelation(New DataRelation(keyref.Name, parentColumns, columns, False), parentColumns, columns)
                    CType(table, EddTable).ParentRelations.Add(relation)
                    CType(parentColumns(0).Table, EddTable).ChildRelations.Add(relation)
                End If
            Next
        End Sub

        Private Shared Function Particles(element As XmlSchemaElement) As IEnumerable(Of XmlSchemaElement)
            Return CType(CType(element.SchemaType, XmlSchemaComplexType).Particle, XmlSchemaGroupBase).Items.Cast(Of XmlSchemaElement)()
        End Function

        ''' <summary>One row per facet: the value under the column's name, each namespaced facet
        ''' attribute as another column; sorted on the last such attribute, else on the value.</summary>
        Private Shared Function NewLookup(type As XmlSchemaSimpleType, columnName As String) As EddLookup
            Dim table As New DataTable(type.Name)
            table.Columns.Add(columnName)
            For Each facet As XmlSchemaEnumerationFacet In CType(type.Content, XmlSchemaSimpleTypeRestriction).Facets.OfType(Of XmlSchemaEnumerationFacet)()
                Dim row As DataRow = table.NewRow()
                row(columnName) = facet.Value
                For Each attribute As XmlAttribute In If(facet.UnhandledAttributes, New XmlAttribute() {})
                    If Not table.Columns.Contains(attribute.LocalName) Then table.Columns.Add(attribute.LocalName)
                    row(attribute.LocalName) = attribute.Value
                Next
                table.Rows.Add(row)
            Next
            Return New EddLookup(table, table.Columns(table.Columns.Count - 1).ColumnName)
        End Function

        Public ReadOnly Property Name As String
            Get
                Return Schema.Id
            End Get
        End Property

        Public ReadOnly Property CommentIndicator As String()
            Get
                Return If(CustomHandler Is Nothing, New String() {}, CustomHandler.CommentIndicator)
            End Get
        End Property

        Public Function SignAndSave(fileName As String, user As String, hashedPassword As String) As Boolean
            Using stream As FileStream = File.Create(fileName)
                Return SignAndSave(stream, user, hashedPassword)
            End Using
        End Function

        ''' <summary>A zip of the tables as tab-delimited text files (TableName.txt) and a signature
        ''' entry: user, hashed password, time and the checksum of the tables' text.</summary>
        Public Function SignAndSave(stream As Stream, user As String, hashedPassword As String) As Boolean
            Dim data As New MemoryStream
            Using archive As New ZipArchive(stream, ZipArchiveMode.Create, True)
                For Each table As DataTable In Tables
                    Dim rows As String() = table.Rows.Cast(Of DataRow).Where(Function(r) r.RowState <> DataRowState.Deleted).Select(Function(r) String.Join(ControlChars.Tab, r.ItemArray)).ToArray()
                    If rows.Length = 0 Then Continue For
                    Dim text As String = String.Join(ControlChars.NewLine, rows)
                    Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
                    data.Write(bytes, 0, bytes.Length)
                    Using writer As New StreamWriter(archive.CreateEntry(table.TableName & ".txt").Open())
                        writer.Write(text)
                    End Using
                Next
                Using writer As New StreamWriter(archive.CreateEntry("signature.txt").Open())
                    writer.WriteLine(user)
                    writer.WriteLine(hashedPassword)
                    writer.WriteLine(Date.Now.ToString("o"))
                    writer.WriteLine(New Global.EarthSoft.Common.Utilities.Checksum(data).ToString)
                End Using
            End Using
            Return True
        End Function

        Public Function GetTable(name As String) As EddTable
            Return CType(Tables(name), EddTable)
        End Function

        ''' <summary>The host's check of an opened EDD: every value of every row that is not a
        ''' comment is set again, so the column and row events reach the handler.</summary>
        Public Sub Check()
            For Each table As DataTable In Tables
                For Each row As DataRow In table.Rows.Cast(Of DataRow).ToArray()
                    If CommentIndicator.Any(Function(c) row(0).ToString.StartsWith(c)) Then Continue For
                    For Each column As EddColumn In table.Columns
                        CheckValue(row, column)
                    Next
                Next
            Next
        End Sub

        ''' <summary>Sets the value again; a value not in the column's lookup gets code 69.</summary>
        Public Sub CheckValue(row As DataRow, column As EddColumn)
            If row.RowState = DataRowState.Detached OrElse row.RowState = DataRowState.Deleted Then Return
            row(column) = row(column)
            If column.Lookup Is Nothing OrElse row.IsNull(column) OrElse
                column.Lookup.Cast(Of DataRowView).Any(Function(v) v(column.ColumnName).ToString = row(column).ToString) Then
                CustomHandler.RemoveError(row, column, EddErrors.NotInLookup)
            Else
                CustomHandler.AddError(row, column, EddErrors.NotInLookup)
            End If
        End Sub
    End Class

    Public Class EddTable
        Inherits DataTable

        Public Event BeforeDataLoad(table As EddTable)
        Public Event AfterDataLoad(table As EddTable)

        Public Shadows ReadOnly ParentRelations As New EddRelationCollection
        Public Shadows ReadOnly ChildRelations As New EddRelationCollection

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Sub InitializeLoad()
            RaiseEvent BeforeDataLoad(Me)
        End Sub

        Public Sub FinalizeLoad()
            RaiseEvent AfterDataLoad(Me)
        End Sub

        ''' <summary>An empty value is stored as DBNull.</summary>
        Protected Overrides Sub OnColumnChanging(e As DataColumnChangeEventArgs)
            If TypeOf e.ProposedValue Is String AndAlso CStr(e.ProposedValue).Length = 0 Then e.ProposedValue = DBNull.Value
            MyBase.OnColumnChanging(e)
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        Public Property Lookup As EddLookup
        Public Property ParentRelations As EddRelationCollection

        Public Sub New(name As String)
            MyBase.New(name, GetType(String))
        End Sub
    End Class

    Public Class EddLookup
        Inherits DataView

        Public Sub New(table As DataTable, sort As String)
            MyBase.New(table, "", sort, DataViewRowState.CurrentRows)
        End Sub

        Public ReadOnly Property OriginalTable As DataTable
            Get
                Return Table
            End Get
        End Property
    End Class

    ''' <summary>A relation found by key values; it enforces no constraint.</summary>
    Public Class EddRelation
        Public ReadOnly RelationName As String
        Private ReadOnly parentColumns As DataColumn()
        Private ReadOnly childColumns As DataColumn()

        Public Sub New(relation As DataRelation, parentColumns As DataColumn(), childColumns As DataColumn())
            RelationName = relation.RelationName
            Me.parentColumns = parentColumns
            Me.childColumns = childColumns
        End Sub

        Public Function GetParentRow(row As DataRow) As DataRow
            Return Matches(parentColumns, row, childColumns).FirstOrDefault()
        End Function

        Public Function GetChildRows(row As DataRow) As DataRow()
            Return Matches(childColumns, row, parentColumns)
        End Function

        Private Shared Function Matches(columns As DataColumn(), row As DataRow, keys As DataColumn()) As DataRow()
            Return columns(0).Table.Rows.Cast(Of DataRow).Where(
                Function(r) r.RowState <> DataRowState.Deleted AndAlso
                    Enumerable.Range(0, keys.Length).All(Function(i) Not row.IsNull(keys(i)) AndAlso r(columns(i)).Equals(row(keys(i))))).ToArray()
        End Function
    End Class

    Public Class EddRelationCollection
        Inherits Dictionary(Of String, EddRelation)

        Public Overloads Sub Add(relation As EddRelation)
            Me(relation.RelationName) = relation
        End Sub
    End Class

    ''' <summary>The reference values of a package, and its database connection.</summary>
    Public Class EddPackage
        Inherits DataSet

        Public Connection As Global.EarthSoft.Common.Data.Connection
    End Class

    Public Structure TestAlternateKey
        Public sample_id As Integer
        Public column_number As String
        Public analytic_method As String
        Public analysis_date As Date
        Public fraction As String
        Public test_type As String
    End Structure

End Namespace

Namespace EarthSoft.EDP.Checks

    Public Class Result
        Public Sub New(handler As EddCustomHandler)
        End Sub
    End Class

End Namespace
