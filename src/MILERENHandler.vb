Imports System.Data.SqlClient
Imports System.Collections.Specialized
Imports System.Xml
Imports System.Xml.Schema
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks
Imports EarthSoft.Common

''' <summary>
''' ErrorChecking and GetParent procedures for the EDGE data
''' </summary>
''' <remarks>Type:MILERENHandler Format:MILEREN,Version:2-2-1</remarks>
Partial Public Class MILERENHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ' Rules version/release
	' EQuIS.MILEREN.2.2.3.0
	' 09/02/2021
	' TTS046872 January 28, 2021 release

	' EQuIS.MILEREN.2.2.2.9
	' 08/28/2020
	' TTS046050 January 28, 2021 release

	' EQuIS.MILEREN.2.2.2.8
	' 07/17/2020
	' TTS044953 TBD release

    ' EQuIS.MILEREN.2.2.2.7
    ' 12/30/2019
    ' TTS41046 TBD release

    '	EQuIS.MILEREN.2.2.2.6
    '	Date: 9/23/2019
    ' TTS#39405 - x-check sample name on field sample and related analytical results
    '	Add legacy ERR26-30 types to ValidateSignature routine
    '	TTS#39939 - More SQL injection modifications
    '
    '	EQuIS.MILEREN.2.2.2.5
    '	Date: 4/11/2019
    '   TTS#35937 - change wdr to wse in error checking code, fix program code in error message ID8003 in Handler
    '   TTS#36487 - Change wdr to wse in EPAR2WSG_v1.def
    '   TTS#37946 - EQuIS WQP release (Schema Version=2.2.1)
    '   TTS#39945 - Signature validation coded in one efd file, but works for both edge and web submission

    '   EQuIS.MILEREN.2.2.2.4
	'	Date: 10/02/2015
    '   TTS#24981 - Remove EPA_REGION from enumerations
    '	Add change for ERR08 ERR09 ERR10 to compare with all related result level records
    '	Add change for special char & xhtml tag in error message
    '	Add change for material_type_code(Lab Temp Probe) and segment_type(Free Product)

    '   EQuIS.MILEREN.2.2.2.3
    '   Date: 8/11/2015
    '   TTS#22816 - Update EFD with new content

    '   EQuIS.MILEREN.2.2.2.2
    '   Date: 6/11/2015
    '   Fix CheckSOLRELIX_BasicCHEM_v1's WQ_ stds logic

    '   EQuIS.MILEREN.2.2.2.1
    '   Date: 6/11/2015
    '   Add ERR36

    '   Rules 2.2.2.0 (2.1.1 schema)
    '   changes:
    '       -- Turned off ERR09
    '       -- Turned on ERR35, ERR36 and ERR37

    '   Rules 1.3.3.0 (1.4.3 schema)
    '   changes:
    '       -- turned off ERR9, ERR16, ERR13
    '       -- Fixed ERR30
    '       -- changed error images

    '   Rules 1.3.2.1
    '   changes:
    '       -- turned off ERR29

    '   Rules 1.3.2.0
    '   changes:
    '       -- turned off ERR30
    '       -- moved validate_signature() calls into ERR12.

    '   remapFlags:
    '       skip_field_code_validation   - disables all disaplistic checks (ERR15's)


    ' Release 1.3.1.2 
    '   - Renumbered the checks to match the help files
    '   - turned off ERR28
    '   - fixed bug where toc_depth was being compared to an empty array (ERR31)
    '   - For ERR30 changed '3320' to '3300'.  They now match the help files

    ' Rules 1.3.1.1 - not released
    '   - renamed IS_METHOD_BLANK -> is_method_blank, etc

    ' Release 1.3.1.0
    '   - renamed SK_MCL_UNITS_CODE_BQ to MCL_UNITS_CODE_BQ
    '   - fixed bug where result_value was being checked as if each row was a Pu-Am-Cm check
    '   - added code that sets result_type_code to 'COMPARABLE' for Ba-137M for when result_type_code is null
    '   - changed result_type_code to 'TOTAL' for Th-228
    '   - added logic so if sat.MCL_UNITS_CODE_BQ is not set then it uses ssa_mcl_units_code_bq from station table

    ' Release 1.3.0.0
    '   - changed to allow multiple <=,<,>=,>,=                     
    ' Release 1.2.3.3
    '   - removed ERR13
    '   - limited ERR25 to throw an error if material_type_code = 'GROUNDWATER%' 
    '   - fixed bug in ERR30
    ' Release 1.2.3.2
    '   - turned on ERR09
    ' Release 1.2.3.1    
    '   - Turned off ERR18
    ' Release 1.2.3.0
    '   - Added logic to consider is_method_blank, is_trip_blank,... columns in sample table. Please note that
    '   This change is not consistent with SOLRELIX_BetaJI handler. Becuase of this we should not allow these 
    '   flags for this format
    '   - Updated the code to get action_levels from EFD directly (new version of EFD)
    '   - Fixed ERR30 logic
    ' Release 1.2.2.0
    '   - Updated error file with new images
    ' Version 1.2.1
    '   - Error ERR23, run it only on abs_rad rows
    ' Version 1.2.0
    '   - First gamma release

#Region "Fields"

    Private m_Url As String = ""
    Private m_programCodes As New DataSet

    Private Connection As Connection = Nothing
    Private _formatDefinition As EddFormatDefinition = Nothing

    Private sampleTypeCode_for_ERR21 As New StringCollection

    Private EPAR2DPR_v1 As DataTable
    Private EPAR2SMP_v1 As DataTable
    Private EPAR2TRS_v1 As DataTable
    Private EPAR2TRSQC_v1 As DataTable
    Private EPAR2LOC_v1 As DataTable
    Private SOLRELIX_BasicCHEM_v1 As DataTable
    Private EPAR2FRES_v1 As DataTable

    Private Files_v1 As EddTable                           '-- S09
    Private FieldSample_v1 As EddTable
    Private WaterLevel_v1 As DataTable                       '-- S14
    Private WaterLevel_Purge As EddTable                  '-- S14

    Private wellConstruction As EddTable
    Private materialTypeCode As EddColumn
    Private segmentType As EddColumn

    'EddRelations
    Private Smp_Trs As EddRelation                        '-- S01(sys_sample_code)
    Private Smp_TrsQc As EddRelation                      '-- S03(sys_sample_code)
    Private sampleRow As DataRow

    Private actionLevelsList As New List(Of ActionLevel)
    Private IsEdge As Boolean = False
    Private Edge_AnalyticMethod As String = String.Empty
    Private IsLoading As Boolean = False

    Dim resultChecker As Result

    Private _groundwaterCount As Integer = 0

    Private segment_END_CAP As String
    Private segment_FILTER_PACK As String
    Private segment_GROUTED_ANNULUS As String
    Private segment_PROTECTIVE_COVER As String
    Private segment_SCREEN As String
    Private segment_SEAL As String
    Private segment_SOLID_WELL_RISER As String
    Private segment_TOP_OF_CAP As String

    Private DRP_Lookup As New Dictionary(Of String, EddLookup)
    Private DRP_HasDataRow As Boolean = False
    Private _ButtonClicked As Boolean = False
    Private OpenDialog As Object

#End Region

#Region "Constants"

    ''' <summary>
    ''' The filter uses placeholders {0} to {3} and {5}, so String.Format must get at least six
    ''' arguments. The fifth argument never reaches the filter. Each value sits inside single
    ''' quotes.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{0}' AND lab_anl_method_name = '{1}' AND analysis_date = '{2}' AND total_or_dissolved = '{3}' AND test_type = '{5}'"

#End Region

    ''' <summary>
    ''' Gets/Sets the URL that will receive the XML message.
    ''' </summary>
    Public Property Url() As String
        Get
            Return m_Url
        End Get
        Set(ByVal Value As String)
            m_Url = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the same field as Url, so setting Url also changes the submit address.
    ''' </summary>
    Public Overrides ReadOnly Property edpSubmit_Url() As String
        Get
            Return m_Url
        End Get
    End Property

    ''' <summary>
    ''' A table cotaining all the program codes available to the user.
    ''' </summary>
    Public ReadOnly Property ProgramCodes() As DataTable
        Get
            ' Returns Nothing when no SignSubmit table has been loaded, so callers must check for
            ' it.
            If (m_programCodes.Tables.Contains("SignSubmit")) Then
                Return m_programCodes.Tables("SignSubmit")
            End If
            Return Nothing
        End Get
    End Property

    Public Sub New()
        MyBase.New()

        ' These are the sample types for which parent_sample_code is required, the same eight
        ' codes named in the ERR10 message. StringCollection.Contains is case-sensitive, so
        ' lookups must use these exact uppercase codes.
        sampleTypeCode_for_ERR21.Add("BD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("FR")
        sampleTypeCode_for_ERR21.Add("FS")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("MS")
        sampleTypeCode_for_ERR21.Add("SD")
        sampleTypeCode_for_ERR21.Add("MSD")

        resultChecker = New Result(Me)
        CommentIndicator = New String() {"#"}

    End Sub

    Public Overrides Property Err() As EarthSoft.EDP.EddError
        Get
            Return MyBase.Err
        End Get
        Set(ByVal value As EarthSoft.EDP.EddError)
            ' The defaults are applied on every assignment. Any status set on the object
            ' beforehand for these two codes is replaced with OFF.
            Me._Err = value

            '-- Default setting for ERR13, ERR14
            Me._Err.SetStatus(eddErrors.OutOfRange_Result, EddError.ErrorStatus.OFF)  '-- Result is outside the maximum and minimum range
            Me._Err.SetStatus(eddErrors.BLANK_NOT_EMPTY, EddError.ErrorStatus.OFF)     '-- Blank entered but value is expected

        End Set
    End Property

    ''' <summary>
    ''' Returns the appropriate error message.
    ''' </summary>
    ''' <param name="err">EDD error code flag</param>
    ''' <returns>Text of the error message</returns>
    Public Overrides Function ErrorMessage(ByVal err As EarthSoft.EDP.EddErrors) As String
        ' Codes not listed fall through to the base handler's text. The number in parentheses is
        ' part of the user-facing text and is not taken from the enum name: ERR04 ends with "(20)"
        ' while ERR08 ends with "(8)". Keep it when rewording.
        Select Case err
            Case EarthSoft.EDP.EddErrors.ERR01
                Return "Reportable_result cannot be 'Yes' where organic_yn=Y and lab_qualifiers=B. (1)"
            Case EarthSoft.EDP.EddErrors.ERR02
                Return "Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R. (2)"
            Case EarthSoft.EDP.EddErrors.ERR03
                Return "Measurement_date cannot precede calibration_date. (3)"
            Case EarthSoft.EDP.EddErrors.ERR04
                Return "Sample must have related test/result. (20)"
            Case EarthSoft.EDP.EddErrors.ERR05
                Return "Reporting_detection_limit cannot be null when detect_flag=N. (5)"
            Case EarthSoft.EDP.EddErrors.ERR06
                Return "Result_value is required where detect_flag=Y. (6)"
            Case EarthSoft.EDP.EddErrors.ERR07
                Return "Cannot be less than the original concentration. (7)"
            Case EarthSoft.EDP.EddErrors.ERR08
                Return "Sys_loc_code is required where sample_type_code=N. (8)"
            Case EarthSoft.EDP.EddErrors.ERR09
                Return "Date cannot precede sample_date. (9)"
            Case EarthSoft.EDP.EddErrors.ERR10
                Return "Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD. (10)"
            Case EarthSoft.EDP.EddErrors.ERR11
                Return "If analysis_location = FL or LB, then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required."
            Case EarthSoft.EDP.EddErrors.ERR12
                Return "Total decimal digits cannot exceed 10 decimal places."
            Case EarthSoft.EDP.EddErrors.OutOfRange_Result
                Return "Warning: The result is outside the baseline range for this parameter."
            Case EarthSoft.EDP.EddErrors.BLANK_NOT_EMPTY
                Return "Warning: field should be populated."
            Case EarthSoft.EDP.EddErrors.ERR15
                Return "Result_value is required unless detect_flag='N', qualifier='<', and quantitation_limit is populated."
            Case Else
                Return MyBase.ErrorMessage(err)
        End Select

    End Function

    Public Overrides Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        ' Stored first so the checks wired below find the connection and format definition already
        ' set.
        Connection = Efd.package.Connection
        _formatDefinition = Efd

        ' DirectCast throws if EPAR2WSG_v1 is not an EddTable. This runs outside the Try, so a
        ' missing or differently typed table aborts the method before any handler is registered.
        wellConstruction = DirectCast(Efd.Tables("EPAR2WSG_v1"), Global.EarthSoft.EDP.EddTable)
        materialTypeCode = wellConstruction.Columns("material_type_code")
        segmentType = wellConstruction.Columns("segment_type")

        EPAR2DPR_v1 = Efd.Tables("EPAR2DPR_v1")
        EPAR2SMP_v1 = Efd.Tables("EPAR2SMP_v1")
        EPAR2TRS_v1 = Efd.Tables("EPAR2TRS_v1")
        EPAR2TRSQC_v1 = Efd.Tables("EPAR2TRSQC_v1")
        EPAR2LOC_v1 = Efd.Tables("EPAR2LOC_v1")
        EPAR2FRES_v1 = Efd.Tables("EPAR2FRES_v1")

        Files_v1 = Efd.Tables("Files_v1")                '-- S08
        WaterLevel_Purge = Efd.Tables("WaterLevel_Purge")               '-- S14
        SOLRELIX_BasicCHEM_v1 = Efd.Tables("SOLRELIX_BasicCHEM_v1")
        ' These registrations are outside the Try. A table name missing from the format makes
        ' AddHandler fail, and every handler after it stays unregistered.
        AddHandler EPAR2SMP_v1.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckEPAR2SMP_v1)
        AddHandler EPAR2TRS_v1.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckEPAR2TRS_v1)
        AddHandler EPAR2TRSQC_v1.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckEPAR2TRSQC_v1)
        AddHandler EPAR2LOC_v1.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckEPAR2LOC_v1)
        ' EPAR2BAT_v1 is checked per row change rather than per column edit.
        AddHandler Efd.Tables("EPAR2BAT_v1").RowChanged, New DataRowChangeEventHandler(AddressOf CheckEPAR2BAT_v1)
        AddHandler SOLRELIX_BasicCHEM_v1.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckSOLRELIX_BasicCHEM_v1)
        AddHandler Efd.Tables("SOLRELIX_BasicLOC_v1").ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckSOLRELIX_BasicLOC_v1)
        AddHandler EPAR2FRES_v1.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckEPAR2FRES_v1)
        AddHandler WaterLevel_Purge.ColumnChanged, New DataColumnChangeEventHandler(AddressOf CheckWaterLevel_Purge)         '-- S14

        ' Files_v1 and WaterLevel_Purge share the same load handlers. Only the sender tells them
        ' apart.
        AddHandler WaterLevel_Purge.BeforeDataLoad, AddressOf BeforeDataLoad
        AddHandler WaterLevel_Purge.AfterDataLoad, AddressOf AfterDataLoad
        AddHandler Files_v1.AfterDataLoad, AddressOf AfterDataLoad
        AddHandler Files_v1.BeforeDataLoad, AddressOf BeforeDataLoad

        ' The same cross-check runs on change and on delete, so removing a row also re-evaluates
        ' it.
        AddHandler EPAR2DPR_v1.RowChanged, AddressOf DRP_CrossCheck
        AddHandler EPAR2DPR_v1.RowDeleted, AddressOf DRP_CrossCheck

        AddHandler EPAR2SMP_v1.RowChanged, AddressOf ERR20

        'EddRelations
        Smp_Trs = CType(EPAR2TRS_v1, EddTable).ParentRelations("FK_EPAR2TRS_v1_EPAR2SMP_v1")        '-- S01(sys_sample_code)
        Smp_TrsQc = CType(EPAR2TRSQC_v1, EddTable).ParentRelations("FK_EPAR2TRSQC_v1_EPAR2SMP_v1")  '-- S03(sys_sample_code)

        Try

            ' Only includes whose location contains "-enum", in any letter case, are scanned for
            ' action levels.
            For Each incl As XmlSchemaInclude In Efd.Schema.Includes

                If incl.SchemaLocation.ToLower().Contains("-enum") Then

                    For Each item As XmlSchemaObject In incl.Schema.Items
                        ' Every item in an "-enum" include is cast to XmlSchemaSimpleType, and its
                        ' content to a restriction. Any other kind of item throws here. The Catch
                        ' below then skips Edge detection and the segment remaps, leaving those
                        ' fields at their defaults.
                        If CType(item, XmlSchemaSimpleType).Name = "action_levels" Then
                            For Each content As XmlSchemaObject In CType(CType(item, XmlSchemaSimpleType).Content, XmlSchemaSimpleTypeRestriction).Facets
                                ' Compares the exact runtime type name, so derived facet types are
                                ' ignored.
                                If content.GetType().Name = "XmlSchemaEnumerationFacet" Then
                                    Dim c As XmlSchemaEnumerationFacet = content
                                    Dim value As String = c.Value.Trim()
                                    ' Blank or whitespace-only values are skipped. Repeated values
                                    ' are added again, since the list keeps duplicates.
                                    If value.Length > 0 Then
                                        Dim action As New ActionLevel(value)
                                        Dim location As String = String.Empty
                                        ' Only the first extra attribute on the facet is read as
                                        ' the location, whatever its name. A blank value leaves
                                        ' Location unset.
                                        If c.UnhandledAttributes IsNot Nothing AndAlso c.UnhandledAttributes.Length > 0 Then
                                            location = c.UnhandledAttributes(0).Value.Trim()
                                            If location.Length > 0 Then
                                                action.Location = location
                                            End If
                                        End If
                                        actionLevelsList.Add(action)
                                    End If
                                End If
                            Next
                        End If
                    Next
                End If
            Next

            ' The host is detected by an app domain name starting with "EDGE", in any case. In any
            ' other host, IsEdge stays False and Edge_AnalyticMethod stays empty.
            If AppDomain.CurrentDomain.FriendlyName.ToUpper.StartsWith("EDGE") Then
                IsEdge = True

                If Efd.package.Tables.Contains("st_config") Then
                    Dim edgeCriteria As String = "config_section='EarthSoft.EDP.Formats' and config_key='EQEDD' and object_type='column' and object_value='analytic_method'"
                    ' Only the first matching st_config row is used. A null or whitespace-only
                    ' string_value leaves Edge_AnalyticMethod empty.
                    Dim analyticMethods() As DataRow = Efd.package.Tables("st_config").Select(edgeCriteria)
                    If analyticMethods.Length > 0 AndAlso analyticMethods(0).IsNull("string_value") = False Then
                        If analyticMethods(0)("string_value").ToString.Trim.Length > 0 Then
                            Edge_AnalyticMethod = analyticMethods(0)("string_value").ToString.Trim
                        End If
                    End If
                End If
            End If

            '-- assign the segment_types to vars that will be used repeatedly so we don't hit the database every time and query the value
            segment_END_CAP = GetRemapInternal("edge_segment_type", "segment_type", "END_CAP", Efd.package)
            segment_FILTER_PACK = GetRemapInternal("edge_segment_type", "segment_type", "FILTER_PACK", Efd.package)
            segment_GROUTED_ANNULUS = GetRemapInternal("edge_segment_type", "segment_type", "GROUTED_ANNULUS", Efd.package)
            segment_PROTECTIVE_COVER = GetRemapInternal("edge_segment_type", "segment_type", "PROTECTIVE_COVER", Efd.package)
            segment_SCREEN = GetRemapInternal("edge_segment_type", "segment_type", "SCREEN", Efd.package)
            segment_SEAL = GetRemapInternal("edge_segment_type", "segment_type", "SEAL", Efd.package)
            segment_SOLID_WELL_RISER = GetRemapInternal("edge_segment_type", "segment_type", "SOLID_WELL_RISER", Efd.package)
            segment_TOP_OF_CAP = GetRemapInternal("edge_segment_type", "segment_type", "TOP_OF_CAP", Efd.package)

        Catch ex As Exception
            ' The exception is shown, not rethrown. Handlers registered above stay active even if
            ' the action levels were only partly read.
            Message.Show(ex)
        End Try
    End Sub

#Region "EPAR2SMP_v1"

    '-- S14-S21
    Private Sub CheckEPAR2SMP_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' Column names are lowered, so matching ignores case. Columns not listed here raise no
        ' check.
        Select Case e.Column.ColumnName.ToLower
            Case "sys_loc_code"
                '(S14)	If sys_loc_code is blank then error ERR19
                ERR19(e)

            ' ERR21 runs from both sample_type_code and parent_sample_code, so the pairing rule is
            ' rechecked whichever side is edited.
            Case "sample_type_code"
                '(S15)	If sample_type_code is blank then error ERR19
                ERR19(e)
                '(S19)	If sample_type_code = BD, FD, etc. and parent_sample_code is blank, then error ERR21
                ERR21(e)

            Case "parent_sample_code"
                '(S19)	If sample_type_code = BD, FD, etc. and parent_sample_code is blank, then error ERR21
                '(S20)	If parent_sample_code is not blank then the parent_sample_code must exist in the EPAR2SMP_v1.sys_sample_code column
                ERR21(e)

            Case "sample_date"

            Case "start_depth"

            Case "end_depth"

            Case "depth_unit"

            Case "sample_matrix_code"

        End Select
    End Sub

#End Region

#Region "EPAR2TRS_v1"

    Private Sub CheckEPAR2TRS_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)

        Select Case e.Column.ColumnName.ToLower
            ' ERR02 runs from both reportable_result and lab_qualifiers, so editing either column
            ' re-evaluates the pair.
            Case "reportable_result"
                '(S25)	reportable_result cannot  = Y where organic_yn=Y and the lab_qualifiers is not blank.
                ERR02(e)

            Case "lab_qualifiers"
                '(S24)	reportable_result cannot = Y where lab_qualifiers=E, G, P, or R
                ERR02(e)
                '(S30)	Validate multiple lab qualifiers
                ERR30(e)

            Case "organic_yn"

            ' The three dates are compared with the parent sample's sample_date through Smp_Trs.
            ' The column name is passed so one routine serves all three.
            Case "analysis_date"
                '(S31)	analysis_date must equal or follow sample_date (EPAR2SMP_v1)
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)

            Case "prep_date"
                '(S31)	prep_date must equal or follow sample_date (EPAR2SMP_v1)
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)

            Case "leachate_date"
                '(S31)	leachate_date must equal or follow sample_date (EPAR2SMP_v1)
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)

            Case "result_value"
                '(S28)	result_value is required unless detect_flag = N , qualifier = <  and quantitation_limit is populated.
                ERR22(e)

            ' detect_flag feeds both ERR22 and ERR23, so both run when it changes.
            Case "detect_flag"
                '(S29)	reporting_detection_limit is required where detect_flag = Y
                ERR22(e)

                '(S34)	reporting_detection_limit must = Y where detect_flag = N , result_value is blank and result_type_code = FINAL
                ERR23(e)

            Case "reporting_detection_limit"
                '(S34)	reporting_detection_limit must = Y where detect_flag = N , result_value is blank and result_type_code = FINAL
                ERR23(e)

            Case "result_type_code"
                '(S34)	reporting_detection_limit must = Y where detect_flag = N , result_value is blank and result_type_code = FINAL
                ERR23(e)

            ' Each of the six lab fields routes to ERR25, so the rule is recomputed whichever
            ' field changes.
            Case "analysis_location"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "lab_name_code"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "qc_level"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "lab_sample_id"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "lab_matrix_code"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "dilution_factor"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "interpreted_qualifiers"
                '(S30)	Validate multiple lab qualifiers
                ERR30(e)

            Case "validator_qualifiers"
                '(S30)	Validate multiple lab qualifiers
                ERR30(e)

            Case "counting_error"
                ERR32(e)

            Case "uncertainty"
                ERR32(e)

        End Select

    End Sub

#End Region

#Region "EPAR2TRSQC_v1"

    ''' <summary>
    ''' Mirrors CheckEPAR2TRS_v1 but uses Smp_TrsQc. Here lab_qualifiers runs only ERR02 and
    ''' result_type_code has no case, so those edits on QC rows do not rerun ERR30 or ERR23.
    ''' </summary>
    Private Sub CheckEPAR2TRSQC_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "reportable_result"
                '(S25)	reportable_result cannot  = Y where organic_yn=Y and the lab_qualifiers is not blank.
                ERR02(e)

            Case "lab_qualifiers"
                '(S24)	reportable_result cannot = Y where lab_qualifiers=E, G, P, or R
                ERR02(e)

            Case "organic_yn"

            Case "analysis_date"
                '(S31)	analysis_date must equal or follow sample_date (EPAR2SMP_v1)
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)

            Case "prep_date"
                '(S31)	prep_date must equal or follow sample_date (EPAR2SMP_v1)
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)

            Case "leachate_date"
                '(S31)	leachate_date must equal or follow sample_date (EPAR2SMP_v1)
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)

            Case "result_value"
                '(S28)	result_value is required unless detect_flag = N , qualifier = <  and quantitation_limit is populated.
                ERR22(e)

            Case "detect_flag"
                '(S29)	reporting_detection_limit is required where detect_flag = Y
                ERR22(e)

                '(S34)	reporting_detection_limit must = Y where detect_flag = N , result_value is blank and result_type_code = FINAL
                ERR23(e)

            Case "reporting_detection_limit"
                '(S34)	reporting_detection_limit must = Y where detect_flag = N , result_value is blank and result_type_code = FINAL
                ERR23(e)

            Case "analysis_location"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "lab_name_code"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "qc_level"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "lab_sample_id"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "lab_matrix_code"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "dilution_factor"
                '(S35)	analysis_location, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and/or dilution_factor is require where sample_type_code = N
                ERR25(e)

            Case "interpreted_qualifiers"
                '(S30)	Validate multiple lab qualifiers
                ERR30(e)

            Case "validator_qualifiers"
                '(S30)	Validate multiple lab qualifiers
                ERR30(e)

            Case "counting_error"
                ERR32(e)

            Case "uncertainty"
                ERR32(e)

        End Select
    End Sub

#End Region

End Class
