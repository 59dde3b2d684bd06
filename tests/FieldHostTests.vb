''' <summary>J14: the field host's action levels and EPAR2FRES_v1 warnings, which run only in an
''' app domain whose name starts with EDGE.</summary>
Public Class FieldHostTests
    ''' <summary>
    ''' Reference values for the Edd constructor. Action level AL_MW01 gives PH a warning level of
    ''' 10 mg/l and gives TEMP an action level of 1 and a minimum warning level of 0. A factor of
    ''' 0.001 converts ug/l to mg/l.
    ''' </summary>
    Public Const ReferenceValues As String = "<rvf>" &
        "<dt_action_level_parameter><action_level_code>AL_MW01</action_level_code><param_code>PH</param_code><unit>mg/l</unit><warning_level>10</warning_level></dt_action_level_parameter>" &
        "<dt_action_level_parameter><action_level_code>AL_MW01</action_level_code><param_code>TEMP</param_code><action_level>1</action_level><action_level_note>abs</action_level_note><warning_level_min>0</warning_level_min></dt_action_level_parameter>" &
        "<rt_unit_conversion_factor><reported_unit>ug/l</reported_unit><target_unit>mg/l</target_unit><conversion_factor>0.001</conversion_factor></rt_unit_conversion_factor>" &
        "</rvf>"

    ''' <summary>Loads field results, checks them, then empties one; runs in the app domain it is
    ''' created in and returns "row column code" for every error recorded.</summary>
    Public Class Run
        Inherits MarshalByRefObject

        Public Function Errors() As String()
            Dim edd As New Edd(ReferenceValues)
            ' A converts to 50000 × 0.001 = 50 mg/l, which is above the PH warning level of 10,
            ' and is expected out of range. B converts to 5 mg/l and is expected to pass. D, E and
            ' F are TEMP readings on consecutive days, and only E and F are expected to be flagged
            ' for screening.
            For Each values As String In {"A;PH;50000;ug/l;2024-05-01", "B;PH;5000;ug/l;2024-05-01", "C;PH;;mg/l;2024-05-01",
                                          "D;TEMP;10.1;C;2024-05-01", "E;TEMP;10.2;C;2024-05-02", "F;TEMP;10;C;2024-05-03"}
                Dim v As String() = values.Split(";"c)
                edd.Add("EPAR2FRES_v1", "sys_sample_code=" & v(0), "sys_loc_code=MW-01", "cas_rn=" & v(1), "result_value=" & v(2), "result_unit=" & v(3),
                        "result_date=" & v(4), "remark=R", "detect_flag=N", "qualifier=<")
            Next
            edd.Efd.Check()
            ' Rows(3) is D. Its expected RecommendedField can only come from this edit after
            ' Check, and it matches what C gets for a value that was empty from the start.
            edd.Efd.Tables("EPAR2FRES_v1").Rows(3)("result_value") = DBNull.Value
            ' Handler.Errors maps each flagged row to its column and code pairs. Sorting the
            ' flattened strings makes the comparison independent of the order in which errors were
            ' recorded.
            Return edd.Handler.Errors.SelectMany(Function(p) p.Value.Select(Function(c) String.Format("{0} {1} {2}", p.Key("sys_sample_code"), c.Item1, c.Item2))).OrderBy(Function(s) s).ToArray()
        End Function
    End Class

    <Fact>
    Public Sub FieldHostWarnsOnLevelsRecommendedResultsAndConsecutiveResults()
        ' The field warnings run only where the domain name starts with EDGE. Reusing the current
        ' setup information lets the new domain load the same assemblies.
        Dim domain As AppDomain = AppDomain.CreateDomain("EDGE", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' Run derives from MarshalByRefObject, so this returns a proxy, and Errors executes
            ' inside the EDGE domain.
            Dim run As Run = CType(domain.CreateInstanceAndUnwrap(GetType(Run).Assembly.FullName, GetType(Run).FullName), Run)
            Assert.Equal({"A result_value DataValueOutOfRange", "C result_value RecommendedField", "D result_value RecommendedField",
                          "E result_value ActionLevelScreening", "F result_value ActionLevelScreening"}, run.Errors())
        Finally
            AppDomain.Unload(domain)
        End Try
    End Sub

    <Fact>
    Public Sub OtherHostsRaiseNoFieldWarnings()
        ' Constructed directly, Run executes in the test's own domain, where even the out-of-range
        ' and recommended-field errors are expected to be absent.
        Assert.Empty(New Run().Errors())
    End Sub
End Class
