' The host's part of a run: loads the format, creates the handler, gives it Err and the format,
' opens each EDD file named on the command line (its table: the last dot-separated part of the
' name that names one), checks the EDD and prints every recorded error.
' Usage: Example.exe [--edge] [--rvf FILE] [--sign] [--presample DB FACILITY_ID] [FILE...]
Module Program
    Function Main(args As String()) As Integer
        ' With --edge, the program runs itself again inside a new application domain named EDGE,
        ' passing the same arguments, and returns that run's exit code. The name check stops the
        ' second run from starting a third.
        If args.Contains("--edge") AndAlso Not AppDomain.CurrentDomain.FriendlyName.ToUpper.StartsWith("EDGE") Then
            Return AppDomain.CreateDomain("EDGE").ExecuteAssembly(Reflection.Assembly.GetExecutingAssembly().Location, args)
        End If

        Dim efd As New EddFormatDefinition(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MILEREN.xsd"))
        Dim files As New List(Of String)
        For i As Integer = 0 To args.Length - 1
            Select Case args(i)
                Case "--rvf"
                    ' The next argument is taken as an XML file path and read into the package.
                    i += 1
                    efd.package.ReadXml(args(i))
                Case "--presample"
                    ' The two following arguments are a connection string and an integer ID. CInt
                    ' throws if the second is not numeric.
                    efd.package.Connection = New EarthSoft.Common.Data.Connection(args(i + 1), CInt(args(i + 2)))
                    i += 2
                ' These flags are handled elsewhere and are skipped here so they are not treated
                ' as file names.
                Case "--edge", "--sign"
                Case Else
                    files.Add(args(i))
            End Select
        Next

        Dim handler As New MILERENHandler()
        handler.Err = New EddError()
        efd.CustomHandler = handler
        handler.AddDataHandlers(efd)

        If efd.package.Connection IsNot Nothing Then
            Dim name As String = handler.PopulatePreSamplingEdd(efd, efd.package, "", "")
            Console.WriteLine(name)
            Dim table As DataTable = efd.Tables("EPAR2LOC_v1")
            File.WriteAllLines(name, {"#" & String.Join(vbTab, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))}.Concat(
                table.Rows.Cast(Of DataRow).Select(Function(r) String.Join(vbTab, r.ItemArray))))
        End If

        For Each file As String In files
            ' For example, "site.EPAR2FRES_v1.txt" selects EPAR2FRES_v1. A name with no matching
            ' part passes an empty table name.
            Dim table As String = Path.GetFileName(file).Split("."c).LastOrDefault(Function(p) efd.Tables.Contains(p))
            handler.Open(file, efd, If(table, ""))
        Next
        ' Check runs once, after every file is loaded.
        efd.Check()

        If args.Contains("--sign") Then
            Using dialog As New SignSubmit(efd)
                dialog.ShowDialog()
            End Using
        End If

        For Each table As DataTable In efd.Tables
            If table.Rows.Count > 0 Then Console.WriteLine("{0}: {1} rows", table.TableName, table.Rows.Count)
        Next
        ' Detached rows are skipped. The rest are ordered by table, then row position.
        For Each pair In handler.Errors.Where(Function(p) p.Key.RowState <> DataRowState.Detached).
                OrderBy(Function(p) efd.Tables.IndexOf(p.Key.Table)).ThenBy(Function(p) p.Key.Table.Rows.IndexOf(p.Key))
            For Each item In pair.Value.OrderBy(Function(c) c.Item1).ThenBy(Function(c) c.Item2)
                ' Each error code is printed both as a number and by name.
                Console.WriteLine("{0}{5}row {1}{5}{2}{5}{3} {6}{5}{4}", pair.Key.Table.TableName, pair.Key.Table.Rows.IndexOf(pair.Key), item.Item1, CInt(item.Item2), handler.ErrorMessage(item.Item2), vbTab, item.Item2)
            Next
        Next
        Return 0
    End Function
End Module
