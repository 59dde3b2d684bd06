Imports Mono.Data.Sqlite

''' <summary>J8: the pre-sampling EDD filled from the database of the connected facility.</summary>
Public Class PreSamplingTests
    <Fact>
    Public Sub FillsTheFacilitysLocationsAndNamesTheEdd()
        ' The temp file becomes the SQLite database. The schema script from the test's base
        ' directory runs first, then the inserts.
        Dim database As String = Path.GetTempFileName()
        Using connection As New SqliteConnection("Data Source=" & database)
            connection.Open()
            For Each sql As String In {File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "database.sql")),
                "INSERT INTO dt_facility VALUES (1, 'F1'), (2, 'F2')",
                "INSERT INTO dt_location (facility_id, sys_loc_code) VALUES (1, 'MW-01'), (1, 'MW-02'), (2, 'MW-09')",
                "INSERT INTO dt_coordinate (facility_id, sys_loc_code, x_coord, company_code) VALUES (1, 'MW-01', -83.5, 'ACME')",
                "INSERT INTO dt_well (facility_id, sys_loc_code, top_casing_elev) VALUES (1, 'MW-01', 101.2)",
                "INSERT INTO dt_measure_datum (facility_id, sys_loc_code, datum_value, start_date) VALUES (1, 'MW-01', 100.5, '2024-01-02')"}
                Using command As New SqliteCommand(sql, connection)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
        Dim edd As New Edd()
        ' Facility id 1 selects F1.
        edd.Efd.package.Connection = New EarthSoft.Common.Data.Connection(database, 1)

        Dim name As String = edd.Handler.PopulatePreSamplingEdd(edd.Efd, edd.Efd.package, "", "")

        ' The name has the form stamp.F1.MILEREN.
        Dim parts As String() = name.Split("."c)
        Assert.Equal({"F1", "MILEREN"}, parts.Skip(1))
        Dim stamp As Date = Date.ParseExact(parts(0), "MMddyyyyHHmmss", Globalization.CultureInfo.InvariantCulture)
        ' The stamp is local time and must fall within two minutes after now.
        Assert.InRange((Date.Now - stamp).TotalMinutes, 0, 2)
        ' An empty filter with a sort on sys_loc_code gives a stable order for the comparisons.
        Dim locations As DataRow() = edd.Efd.Tables("EPAR2LOC_v1").Select("", "sys_loc_code")
        Assert.Equal({"MW-01", "MW-02"}, locations.Select(Function(r) r("sys_loc_code")))
        ' Source columns arrive as text under EDD names: x_coord becomes longitude, company_code
        ' becomes subcontractor_name_code and start_date becomes datum_start_date.
        Assert.Equal({"-83.5", "ACME", "101.2", "100.5", "2024-01-02"},
            {"longitude", "subcontractor_name_code", "top_casing_elev", "datum_value", "datum_start_date"}.Select(Function(c) locations(0)(c)))
        Assert.True(locations(1).IsNull("longitude") AndAlso locations(1).IsNull("datum_value"))
    End Sub
End Class
