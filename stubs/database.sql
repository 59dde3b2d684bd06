-- Schema of the database stand-in (a SQLite file): the tables and columns that the
-- pre-sampling SQL of MILERENHandler.PopulatePreSamplingEdd reads.
CREATE TABLE dt_facility (facility_id INTEGER PRIMARY KEY, facility_code TEXT);
CREATE TABLE dt_location (facility_id INTEGER, sys_loc_code TEXT, loc_name TEXT, loc_desc TEXT, loc_type TEXT,
  loc_purpose TEXT, subfacility_code TEXT, within_facility_yn TEXT, loc_county_code TEXT, loc_district_code TEXT,
  loc_state_code TEXT, loc_major_basin TEXT, loc_minor_basin TEXT, total_depth REAL, geologist TEXT, inspector TEXT,
  stream_code TEXT, start_date TEXT, remark_2 TEXT, loc_type_2 TEXT, PRIMARY KEY (facility_id, sys_loc_code));
CREATE TABLE dt_coordinate (facility_id INTEGER, sys_loc_code TEXT, x_coord REAL, y_coord REAL, elev REAL, elev_unit TEXT,
  coord_type_code TEXT, observation_date TEXT, identifier TEXT, horz_collect_method_code TEXT, horz_accuracy_value REAL,
  horz_accuracy_unit TEXT, horz_datum_code TEXT, elev_collect_method_code TEXT, elev_accuracy_value REAL,
  elev_accuracy_unit TEXT, elev_datum_code TEXT, source_scale TEXT, company_code TEXT, verification_code TEXT,
  reference_point TEXT, geometric_type_code TEXT, rank TEXT, remark TEXT);
CREATE TABLE dt_well (facility_id INTEGER, sys_loc_code TEXT, depth_to_bedrock REAL, top_casing_elev REAL);
CREATE TABLE dt_measure_datum (facility_id INTEGER, sys_loc_code TEXT, datum_value REAL, datum_unit TEXT,
  step_or_linear TEXT, datum_collect_method_code TEXT, datum_desc TEXT, start_date TEXT);
