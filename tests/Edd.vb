<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The format loaded and the handler joined to it as the example joins them.</summary>
Public Class Edd
    Public ReadOnly Efd As New EddFormatDefinition(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MILEREN.xsd"))
    Public ReadOnly Handler As New MILERENHandler()

    Public Sub New(Optional referenceValues As String = Nothing)
        EarthSoft.Common.Message.BoxesOff = True
        If referenceValues IsNot Nothing Then Efd.package.ReadXml(New StringReader(referenceValues))
        Handler.Err = New EddError()
        Efd.CustomHandler = Handler
        Handler.AddDataHandlers(Efd)
    End Sub

    ''' <summary>Adds a row of "column=value" pairs as a loader does.</summary>
    Public Function Add(table As String, ParamArray values As String()) As DataRow
        Dim target As DataTable = Efd.Tables(table)
        ' Every column starts as DBNull, so a column that values does not name stays null in the
        ' added row.
        Dim items As Object() = Enumerable.Repeat(CObj(DBNull.Value), target.Columns.Count).ToArray()
        ' Splitting at the first = keeps any later = in the value, so "Note=a=b" sets Note to
        ' "a=b"; a pair without = or a column name the table lacks makes the indexing below throw.
        For Each pair As String() In values.Select(Function(v) v.Split({"="c}, 2))
            items(target.Columns.IndexOf(pair(0))) = pair(1)
        Next
        Return target.Rows.Add(items)
    End Function

    Public Function Has(row As DataRow, column As String, code As EddErrors) As Boolean
        Dim codes As HashSet(Of Tuple(Of String, EddErrors)) = Nothing
        ' Tuples compare by value, so a fresh Tuple.Create finds a column and code that were
        ' recorded earlier; a row with no entry in Errors gives False.
        Return Handler.Errors.TryGetValue(row, codes) AndAlso codes.Contains(Tuple.Create(column, code))
    End Function

    Public Function Count(row As DataRow) As Integer
        Dim codes As HashSet(Of Tuple(Of String, EddErrors)) = Nothing
        ' Counts the distinct column-and-code pairs recorded for the row, and 0 when the row has
        ' no entry.
        Return If(Handler.Errors.TryGetValue(row, codes), codes.Count, 0)
    End Function
End Class

''' <summary>Answers the file dialog with the given title, once it opens, by typing fileName and
''' pressing its button.</summary>
Public Module FileDialogs
    Public Sub AnswerFileDialog(title As String, button As String, fileName As String)
        ' A Windows Forms timer ticks through the calling thread's message loop, so it is started
        ' before that thread opens the dialog modally; each tick before the title matches does
        ' nothing.
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                Dim dialog As Windows.Forms.Form = Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form).FirstOrDefault(Function(f) f.Text = title)
                If dialog Is Nothing Then Return
                timer.Stop()
                ' The first editable drop-down box takes the file name; First throws if the dialog
                ' has no such box or no button with that text.
                dialog.Controls.OfType(Of Windows.Forms.ComboBox).First(Function(c) c.DropDownStyle = Windows.Forms.ComboBoxStyle.DropDown).Text = fileName
                dialog.Controls.OfType(Of Windows.Forms.Button).First(Function(b) b.Text = button).PerformClick()
            End Sub
        timer.Start()
    End Sub
End Module
