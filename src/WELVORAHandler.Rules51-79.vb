' Holds row-level validation rules for the handler. Each rule reads fields of the row behind a
' DataColumnChangeEventArgs and then calls AddError or RemoveError for one EddErrors code on a
' named column. Most rules clear their error whenever the condition no longer holds, so running
' them again after an edit keeps the flags in step with the data. They draw on reference tables of
' _formatDefinition.Package, the VI_ tables, and class-level caches (sampleRow, viSampleRow,
' wellRows, basicWellRows, dbSysLocCodes, dbSubfacilities). Some rules also query the database
' through the package connection.
Option Explicit On
Option Strict Off

Imports System.Text.RegularExpressions
Imports EarthSoft.EDP

Partial Public Class WELVORAHandler
    Inherits EddCustomHandler

#Region "Class Declarations"

    'Format definition
    'Filesets
    'Sequential Fileset VI tables
    'Relations
    'Rows
    'Q.A. objects

#End Region

#Region "Package Level Error Checks"

    ''' <summary>
    ''' A row whose sample_source is LAB in any case must use a sample type of class LQ, or Err38
    ''' goes on sample_type_code. For example, source "lab" with a type whose class is "N" is
    ''' flagged.
    ''' </summary>
    Friend Sub ERR51(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("sample_source").ToString.ToUpperInvariant() = "LAB" AndAlso Not .IsNull("sample_type_code") Then
                ' Rows.Find searches rt_sample_type by its primary key using the code as a string,
                ' and gives Nothing when no row matches.
                Dim sampleTypeRow As DataRow = _formatDefinition.Package.Tables("rt_sample_type").Rows.Find(.Item("sample_type_code").ToString)
                ' A code that is missing from rt_sample_type clears the error here. Only a row
                ' that is found with a non-LQ class is flagged.
                If sampleTypeRow IsNot Nothing AndAlso sampleTypeRow("sample_type_class").ToString.ToUpperInvariant <> "LQ" Then
                    AddError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err38)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err38)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_type_code"), EddErrors.Err38)
            End If
        End With
    End Sub

    ''' <summary>
    ''' sample_method is required when the sample type has class NF or NFQ in rt_sample_type.
    ''' Apostrophes are doubled for the Select filter, so a code like O'X becomes 'O''X' and cannot
    ''' break the expression.
    ''' </summary>
    Friend Sub ERR52(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("sample_method") AndAlso Not .IsNull("sample_type_code") AndAlso _formatDefinition.Package.Tables("rt_sample_type").Select(String.Format("sample_type_code='{0}' and (sample_type_class='NF' or sample_type_class='NFQ')", .Item("sample_type_code").ToString().Replace("'", "''"))).Length > 0 Then
                AddError(e.Row, e.Row.Table.Columns("sample_method"), EddErrors.Err39)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sample_method"), EddErrors.Err39)
            End If
        End With
    End Sub

    ''' <summary>
    ''' For sample types in err53SampleTypes, compared upper-cased, sys_loc_code must be empty. A
    ''' null sample_type_code turns into an empty string through ToString before the lookup.
    ''' </summary>
    Friend Sub ERR53(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("sys_loc_code") AndAlso err53SampleTypes.Contains(.Item("sample_type_code").ToString.ToUpperInvariant()) Then
                ' The early Return keeps the RemoveError below from undoing the error just added.
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err40)
                Return
            End If
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err40)
        End With
    End Sub

    ''' <summary>
    ''' A prep_method given without a prep_date sets Err66 on prep_date. Any other combination
    ''' clears it.
    ''' </summary>
    Private Sub ERR530(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("prep_date") AndAlso Not .IsNull("prep_method") Then
                AddError(e.Row, e.Row.Table.Columns("prep_date"), EddErrors.Err66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("prep_date"), EddErrors.Err66)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A data_provider of UNKNOWN, in any letter case, is flagged with Err54.
    ''' </summary>
    Private Sub ERR54(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("data_provider").ToString.ToUpperInvariant() = "UNKNOWN" Then
                AddError(e.Row, e.Row.Table.Columns("data_provider"), EddErrors.Err54)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("data_provider"), EddErrors.Err54)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Unlike the other rules, this one checks whichever column changed (e.Column), and the error
    ''' is set or cleared on that column. A value is flagged if it contains a double quote or any
    ''' character in the bracket class: $ @ &amp; # % ! = + * &lt; &gt; apostrophe pipe backslash ?
    ''' [ ]. For example, "A&amp;B" is flagged and "A-B" passes.
    ''' </summary>
    Private Sub ERR55(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull(e.Column) AndAlso (.Item(e.Column).ToString.Contains(ControlChars.Quote) OrElse Regex.Matches(.Item(e.Column).ToString, "[$|@|&|#|%|!|=|\+|\*|<|>|'|\|\\|\?|\[|\]]").Count > 0) Then
                AddError(e.Row, e.Column, EddErrors.Err55)
            Else
                RemoveError(e.Row, e.Column, EddErrors.Err55)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A sample cannot be its own parent. The codes are compared lower-cased, so "S-1" against
    ''' "s-1" still sets Err41 on parent_sample_code.
    ''' </summary>
    Private Sub ERR56(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("parent_sample_code") AndAlso Not .IsNull("sys_sample_code")) AndAlso .Item("sys_sample_code").ToString.ToLower = .Item("parent_sample_code").ToString.ToLower Then
                AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.Err41)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.Err41)
            End If
        End With
    End Sub

    ''' <summary>
    ''' sys_loc_code may not equal sys_sample_code, compared without regard to case. A match sets
    ''' Err42 on sys_loc_code.
    ''' </summary>
    Private Sub ERR57(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("sys_loc_code") AndAlso Not .IsNull("sys_sample_code")) AndAlso .Item("sys_sample_code").ToString.ToLower = .Item("sys_loc_code").ToString.ToLower Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err42)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err42)
            End If
        End With
    End Sub

    ''' <summary>
    ''' With a TCLP fraction, leachate_method and leachate_date are each required. They are checked
    ''' separately, so each column gains or loses Err43 on its own. Any other fraction clears both.
    ''' </summary>
    Private Sub ERR58(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("fraction").ToString.ToUpperInvariant() = "TCLP" Then
                If .IsNull("leachate_method") Then
                    AddError(e.Row, e.Row.Table.Columns("leachate_method"), EddErrors.Err43)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("leachate_method"), EddErrors.Err43)
                End If
                If .IsNull("leachate_date") Then
                    AddError(e.Row, e.Row.Table.Columns("leachate_date"), EddErrors.Err43)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("leachate_date"), EddErrors.Err43)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("leachate_method"), EddErrors.Err43)
                RemoveError(e.Row, e.Row.Table.Columns("leachate_date"), EddErrors.Err43)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Runs the same TCLP leachate check, setting or clearing Err43 on leachate_method and
    ''' leachate_date independently.
    ''' </summary>
    Private Sub ERR59(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("fraction").ToString.ToUpperInvariant() = "TCLP" Then
                If .IsNull("leachate_method") Then
                    AddError(e.Row, e.Row.Table.Columns("leachate_method"), EddErrors.Err43)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("leachate_method"), EddErrors.Err43)
                End If
                If .IsNull("leachate_date") Then
                    AddError(e.Row, e.Row.Table.Columns("leachate_date"), EddErrors.Err43)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("leachate_date"), EddErrors.Err43)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("leachate_method"), EddErrors.Err43)
                RemoveError(e.Row, e.Row.Table.Columns("leachate_date"), EddErrors.Err43)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A validation_level is not allowed when validated_yn is N. A null validated_yn becomes an
    ''' empty string and therefore does not trigger the error.
    ''' </summary>
    Private Sub ERR60(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("validation_level") AndAlso .Item("validated_yn").ToString.ToUpper = "N") Then
                AddError(e.Row, e.Row.Table.Columns("validation_level"), EddErrors.Err44)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("validation_level"), EddErrors.Err44)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A detection_limit_unit needs at least one of reporting_detection_limit,
    ''' method_detection_limit or quantitation_limit. The error appears only when all three are
    ''' null.
    ''' </summary>
    Private Sub ERR61(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("detection_limit_unit") AndAlso .IsNull("reporting_detection_limit") AndAlso .IsNull("method_detection_limit") AndAlso .IsNull("quantitation_limit")) Then
                AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.Err46)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.Err46)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A detected result (detect_flag Y) must carry a result_value, or Err47 goes on result_value.
    ''' </summary>
    Private Sub ERR62(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.IsNull("result_value") AndAlso (.Item("detect_flag").ToString.ToUpperInvariant() = "Y")) Then
                AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Err47)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Err47)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A detected result whose value parses to zero is flagged with Err48. For example, "0.0"
    ''' parses to 0 and is flagged, while "abc" fails TryParse and clears the error. Parsing follows
    ''' the current culture.
    ''' </summary>
    Private Sub ERR63(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Dim resultValue As Double
            If (.Item("detect_flag").ToString.ToUpperInvariant() = "Y" AndAlso Not .IsNull("result_value") AndAlso Double.TryParse(.Item("result_value").ToString, resultValue) AndAlso resultValue = 0) Then
                AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Err48)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.Err48)
            End If
        End With
    End Sub

    ''' <summary>
    ''' prep_date must lie between the parent sample's sample_date and the row's analysis_date, both
    ''' inclusive. For example, sampled on the 1st, prepared on the 5th and analysed on the 3rd
    ''' gives Err49 because the prep date comes after the analysis date. This rule serves both
    ''' TestResultQC and VI_TestResultsQC, and each uses its own sample table.
    ''' </summary>
    Private Sub ERR64(ByVal e As DataColumnChangeEventArgs, relation As EddRelation)
        ' When the matching parent table has no rows, the rule returns without touching Err49, so
        ' an earlier flag stays as it is.
        If (e.Row.Table.TableName = TestResultQC.TableName AndAlso Sample.Rows.Count <= 0) OrElse (e.Row.Table.TableName = VI_TestResultsQC.TableName AndAlso VI_Samples.Rows.Count <= 0) Then Return
        Dim parentSampleRow As DataRow = Nothing
        ' The cached sampleRow or viSampleRow is used first. The relation lookup below runs only
        ' when that cache is empty or holds a different sample.
        If e.Row.Table.TableName = TestResultQC.TableName Then
            parentSampleRow = sampleRow
        Else
            parentSampleRow = viSampleRow
        End If
        With e.Row
            Try
                Dim prepDate As DateTime
                Dim sampleDate As DateTime
                Dim analysisDate As DateTime
                If (Not .IsNull("prep_date") AndAlso Not .IsNull("analysis_date") AndAlso Not .IsNull("sys_sample_code")) Then
                    ' This is a case-sensitive match of the cached row's sys_sample_code against
                    ' the row's value.
                    If parentSampleRow Is Nothing OrElse Not parentSampleRow.Item("sys_sample_code").ToString.Equals(.Item("sys_sample_code")) Then
                        ' The parent row is taken from the relation passed in. When there is no
                        ' parent, the rule returns and leaves Err49 unchanged.
                        parentSampleRow = relation.GetParentRow(e.Row)
                        If parentSampleRow Is Nothing Then
                            Return
                        End If
                    End If
                    ' A null sample_date or any date that fails to parse falls to the clearing
                    ' branch. Equal dates pass, because only a strict before or after counts.
                    If (Not parentSampleRow.IsNull("sample_date") AndAlso DateTime.TryParse(.Item("prep_date").ToString, prepDate) AndAlso DateTime.TryParse(parentSampleRow.Item("sample_date").ToString, sampleDate) AndAlso DateTime.TryParse(.Item("analysis_date").ToString, analysisDate) AndAlso (prepDate.CompareTo(sampleDate) < 0 OrElse prepDate.CompareTo(analysisDate) > 0)) Then
                        ' Inside the With block, .Table refers to e.Row.Table.
                        AddError(e.Row, .Table.Columns("prep_date"), EddErrors.Err49)
                    Else
                        RemoveError(e.Row, .Table.Columns("prep_date"), EddErrors.Err49)
                    End If

                Else
                    ' When prep_date, analysis_date or sys_sample_code is missing, the order check
                    ' does not apply, so the error is cleared.
                    RemoveError(e.Row, .Table.Columns("prep_date"), EddErrors.Err49)
                End If
            Catch ex As Exception
                ' ignored
            End Try
        End With
    End Sub

    ''' <summary>
    ''' A detected result whose interpreted_qualifiers contain U anywhere (for example "UJ") must
    ''' fill at least one of minimum_detectable_conc, counting_error, uncertainty or critical_value.
    ''' Otherwise Err50 goes on interpreted_qualifiers.
    ''' </summary>
    Private Sub ERR65(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("detect_flag").ToString.ToUpperInvariant() = "Y" AndAlso Not .IsNull("interpreted_qualifiers") AndAlso .Item("interpreted_qualifiers").ToString.ToUpperInvariant().Contains("U") AndAlso (.IsNull("minimum_detectable_conc") AndAlso .IsNull("counting_error") AndAlso .IsNull("uncertainty") AndAlso .IsNull("critical_value"))) Then
                AddError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.Err50)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.Err50)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A non-detect (detect_flag N) whose interpreted_qualifiers lack a U is flagged. For example,
    ''' "J" is flagged and "UJ" passes. Null qualifiers are never flagged.
    ''' </summary>
    Private Sub ERR66(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("detect_flag").ToString.ToUpperInvariant() = "N" AndAlso Not .IsNull("interpreted_qualifiers") AndAlso Not .Item("interpreted_qualifiers").ToString.ToUpperInvariant().Contains("U")) Then
                AddError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.Err51)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.Err51)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A validated non-detect with interpreted qualifiers needs lab_qualifiers or
    ''' validator_qualifiers. Both columns get Err52 together, and both are cleared together.
    ''' </summary>
    Private Sub ERR67(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("detect_flag").ToString.ToUpperInvariant() = "N" AndAlso .Item("validated_yn").ToString.ToUpperInvariant() = "Y" AndAlso Not .IsNull("interpreted_qualifiers") AndAlso (.IsNull("lab_qualifiers") AndAlso .IsNull("validator_qualifiers"))) Then
                AddError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.Err52)
                AddError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err52)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.Err52)
                RemoveError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err52)
            End If
        End With
    End Sub

    ''' <summary>
    ''' This is the same rule for validated detected results, using Err53 on lab_qualifiers and
    ''' validator_qualifiers.
    ''' </summary>
    Private Sub ERR68(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.Item("detect_flag").ToString.ToUpperInvariant() = "Y" AndAlso .Item("validated_yn").ToString.ToUpperInvariant() = "Y" AndAlso Not .IsNull("interpreted_qualifiers") AndAlso (.IsNull("lab_qualifiers") AndAlso .IsNull("validator_qualifiers"))) Then
                AddError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.Err53)
                AddError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err53)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.Err53)
                RemoveError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err53)
            End If
        End With
    End Sub

    ''' <summary>
    ''' validator_qualifiers are not allowed on a row marked not validated (validated_yn N).
    ''' </summary>
    Private Sub ERR69(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If .Item("validated_yn").ToString.ToUpperInvariant() = "N" AndAlso Not .IsNull("validator_qualifiers") Then
                AddError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err57)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err57)
            End If
        End With
    End Sub

    ''' <summary>
    ''' When both lab and validator qualifiers are present, interpreted_qualifiers must be filled.
    ''' Otherwise Err58 is set on both qualifier columns.
    ''' </summary>
    Private Sub ERR70(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.IsNull("interpreted_qualifiers") AndAlso Not .IsNull("validator_qualifiers") AndAlso Not .IsNull("lab_qualifiers")) Then
                AddError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err58)
                AddError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.Err58)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("validator_qualifiers"), EddErrors.Err58)
                RemoveError(e.Row, e.Row.Table.Columns("lab_qualifiers"), EddErrors.Err58)
            End If
        End With
    End Sub

    ''' <summary>
    ''' sys_loc_code must name a known location. The checks run in order: the VI_Locations key, then
    ''' the package's dt_location rows for the connection's facility, then dbSysLocCodes, and
    ''' finally a database query. Without a connection, only VI_Locations can satisfy the rule.
    ''' </summary>
    Private Sub ERR71(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Try
                If Not .IsNull("sys_loc_code") Then
                    Dim sys_loc_code As String = .Item("sys_loc_code").ToString
                    Dim viRow As DataRow = VI_Locations.Rows.Find(sys_loc_code)
                    If Not viRow Is Nothing Then
                        ' In VI_Locations
                        RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err59)
                        Return
                    ElseIf _formatDefinition.Package.Connection Is Nothing Then
                        AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err59)
                    Else
                        ' Apostrophes are doubled both here and in the SQL below, so a code like
                        ' A'1 is matched literally.
                        Dim dbRows As DataRow() = _formatDefinition.Package.Tables("dt_location").Select(String.Format("facility_id={0} and sys_loc_code='{1}'", _formatDefinition.Package.Connection.FacilityId, sys_loc_code.Replace("'", "''")))
                        If dbRows.Length = 0 Then
                            ' dbSysLocCodes holds codes the database has already confirmed, so a
                            ' confirmed code is queried only once. Codes that were not found are
                            ' not cached and get queried again on each call.
                            If dbSysLocCodes.Contains(sys_loc_code) = False Then
                                Dim data = _formatDefinition.Package.Connection.ExecuteScalar(String.Format("select sys_loc_code from dt_location where facility_id={0} and sys_loc_code='{1}'", _formatDefinition.Package.Connection.FacilityId, sys_loc_code.Replace("'", "''")))
                                ' ExecuteScalar returns Nothing when the query finds no row, and
                                ' that case is treated as an unknown location.
                                If data Is Nothing Then
                                    AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err59)
                                Else
                                    dbSysLocCodes.Add(sys_loc_code)
                                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err59)
                                End If
                            Else
                                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err59)
                            End If
                        Else
                            ' In dt_location table
                            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err59)
                        End If
                    End If
                Else
                    ' An empty sys_loc_code is not checked here, so Err59 is cleared.
                    RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err59)
                End If
            Catch ex As Exception
                ' ignore
            End Try
        End With
    End Sub

    ''' <summary>
    ''' A tic_retention_time is allowed only when result_type_code is TIC in any case. A null
    ''' result_type_code does not raise Err45.
    ''' </summary>
    Private Sub ERR710(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("tic_retention_time") AndAlso Not .IsNull("result_type_code") AndAlso .Item("result_type_code").ToString.ToUpperInvariant <> "TIC" Then
                AddError(e.Row, e.Row.Table.Columns("result_type_code"), EddErrors.Err45)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("result_type_code"), EddErrors.Err45)
            End If
        End With
    End Sub

    ''' <summary>
    ''' building_code must be a known subfacility. The checks mirror the sys_loc_code rule:
    ''' VI_Bldg_Address by key, then the package's dt_subfacility rows for the facility, then the
    ''' dbSubfacilities cache, then a database query.
    ''' </summary>
    Friend Sub ERR72(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("building_code") Then
                Dim building_code As String = .Item("building_code").ToString
                Dim viRow As DataRow = VI_Bldg_Address.Rows.Find(building_code)
                If Not viRow Is Nothing Then
                    ' In VI_Bldg
                    RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.Err60)
                    Return
                ElseIf _formatDefinition.Package.Connection Is Nothing Then
                    AddError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.Err60)
                Else
                    Dim dbRows As DataRow() = _formatDefinition.Package.Tables("dt_subfacility").Select(String.Format("facility_id={0} and subfacility_code='{1}'", _formatDefinition.Package.Connection.FacilityId, building_code.Replace("'", "''")))
                    If dbRows.Length = 0 Then
                        ' Only confirmed codes are added to dbSubfacilities. Codes that were not
                        ' found trigger a new query each time.
                        If dbSubfacilities.Contains(building_code) = False Then
                            Dim data = _formatDefinition.Package.Connection.ExecuteScalar(String.Format("select subfacility_code from dt_subfacility where facility_id={0} and subfacility_code='{1}'", _formatDefinition.Package.Connection.FacilityId, building_code.Replace("'", "''")))
                            If data Is Nothing Then
                                AddError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.Err60)
                            Else
                                dbSubfacilities.Add(building_code)
                                RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.Err60)
                            End If
                        Else
                            RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.Err60)
                        End If
                    Else
                        ' In dt_subfacility table
                        RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.Err60)
                    End If
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("building_code"), EddErrors.Err60)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A prep_method given without a prep_date sets Err66 on prep_date, the same condition ERR530
    ''' tests.
    ''' </summary>
    Private Sub ERR73(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            If .IsNull("prep_date") AndAlso Not .IsNull("prep_method") Then
                AddError(e.Row, e.Row.Table.Columns("prep_date"), EddErrors.Err66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("prep_date"), EddErrors.Err66)
            End If
        End With
    End Sub

    ''' <summary>
    ''' For a validated row with detect_flag Y or N, interpreted_qualifiers must equal either
    ''' validator_qualifiers or lab_qualifiers, ignoring case. Null qualifiers compare as empty
    ''' strings. For example, interpreted "U" with lab "UJ" and no validator qualifiers matches
    ''' neither, so Err111 is set.
    ''' </summary>
    Private Sub ERR74(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If Not .IsNull("interpreted_qualifiers") AndAlso .Item("validated_yn").ToString.ToUpperInvariant() = "Y" AndAlso (.Item("detect_flag").ToString.ToUpperInvariant() = "Y" OrElse .Item("detect_flag").ToString.ToUpperInvariant = "N") AndAlso .Item("validator_qualifiers").ToString.ToUpperInvariant <> .Item("interpreted_qualifiers").ToString.ToUpperInvariant AndAlso .Item("lab_qualifiers").ToString.ToUpperInvariant <> .Item("interpreted_qualifiers").ToString.ToUpperInvariant Then
                AddError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.Err111)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("interpreted_qualifiers"), EddErrors.Err111)
            End If
        End With
    End Sub

    ''' <summary>
    ''' QC sample types (class LQ, FQ or NFQ in rt_sample_type) must not carry a sys_loc_code. MS,
    ''' MSD, FD and RD are exempt before the lookup runs, and an empty sample type is skipped.
    ''' </summary>
    Private Sub ERR75(ByVal e As System.Data.DataColumnChangeEventArgs)
        With e.Row
            Dim sampleType As String = .Item("sample_type_code").ToString.ToUpperInvariant
            If (Not .IsNull("sys_loc_code") AndAlso sampleType.Length > 0 AndAlso sampleType <> "MS" AndAlso sampleType <> "MSD" AndAlso sampleType <> "FD" AndAlso sampleType <> "RD") AndAlso _formatDefinition.Package.Tables("rt_sample_type").Select(String.Format("sample_type_code = '{0}' and (sample_type_class = 'LQ' or sample_type_class= 'FQ' or sample_type_class = 'NFQ')", sampleType.Replace("'", "''"))).Length > 0 Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err63)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err63)
            End If
        End With
    End Sub

    ''' <summary>
    ''' A location whose loc_type contains WELL or PZMTR (for example "MONITORING WELL") needs at
    ''' least one child row through either the Well_Location or the BasicWell_Location relation.
    ''' Otherwise Err100 goes on sys_loc_code.
    ''' </summary>
    Private Sub ERR76(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            Try
                If Not .IsNull("sys_loc_code") AndAlso (.Item("loc_type").ToString.ToUpperInvariant.Contains("WELL") OrElse .Item("loc_type").ToString.ToUpperInvariant.Contains("PZMTR")) Then
                    ' The cached child rows are reused when their first row has the same
                    ' sys_loc_code. An empty or missing cache is always fetched again.
                    If wellRows Is Nothing OrElse wellRows.Length = 0 OrElse Not wellRows(0).Item("sys_loc_code").ToString.Equals(.Item("sys_loc_code")) Then
                        wellRows = Well_Location.GetChildRows(e.Row)
                    End If
                    If basicWellRows Is Nothing OrElse basicWellRows.Length = 0 OrElse Not basicWellRows(0).Item("sys_loc_code").ToString.Equals(.Item("sys_loc_code")) Then
                        basicWellRows = BasicWell_Location.GetChildRows(e.Row)
                    End If
                    If wellRows.Length = 0 AndAlso basicWellRows.Length = 0 Then
                        AddError(e.Row, .Table.Columns("sys_loc_code"), EddErrors.Err100)
                    Else
                        RemoveError(e.Row, .Table.Columns("sys_loc_code"), EddErrors.Err100)
                    End If
                Else
                    RemoveError(e.Row, .Table.Columns("sys_loc_code"), EddErrors.Err100)
                End If
            Catch ex As Exception
                ' ignore
            End Try
        End With
    End Sub

    ''' <summary>
    ''' The four coordinate fields go all-or-none. Each empty field is flagged when any of the other
    ''' three is filled. For example, a row with latitude and longitude but neither alt field set
    ''' flags alt_identifier and alt_coord_type_code.
    ''' </summary>
    Private Sub ERR77(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (.IsNull("latitude") AndAlso (Not .IsNull("longitude") OrElse Not .IsNull("alt_identifier") OrElse Not .IsNull("alt_coord_type_code"))) Then
                AddError(e.Row, e.Row.Table.Columns("latitude"), EddErrors.Err107)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("latitude"), EddErrors.Err107)
            End If
            If (.IsNull("longitude") AndAlso (Not .IsNull("latitude") OrElse Not .IsNull("alt_identifier") OrElse Not .IsNull("alt_coord_type_code"))) Then
                AddError(e.Row, e.Row.Table.Columns("longitude"), EddErrors.Err107)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("longitude"), EddErrors.Err107)
            End If
            If (.IsNull("alt_identifier") AndAlso (Not .IsNull("longitude") OrElse Not .IsNull("latitude") OrElse Not .IsNull("alt_coord_type_code"))) Then
                AddError(e.Row, e.Row.Table.Columns("alt_identifier"), EddErrors.Err107)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("alt_identifier"), EddErrors.Err107)
            End If
            If (.IsNull("alt_coord_type_code") AndAlso (Not .IsNull("longitude") OrElse Not .IsNull("alt_identifier") OrElse Not .IsNull("latitude"))) Then
                AddError(e.Row, e.Row.Table.Columns("alt_coord_type_code"), EddErrors.Err107)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("alt_coord_type_code"), EddErrors.Err107)
            End If

        End With
    End Sub

    ''' <summary>
    ''' An OUTDOOR location must also appear in VI_Outdoor_Locations. The table is scanned row by
    ''' row with an exact, case-sensitive string match, and the late-bound dr.Item relies on Option
    ''' Strict Off.
    ''' </summary>
    Private Sub ERR78(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("sys_loc_code") AndAlso .Item("loc_type").ToString.ToUpperInvariant() = "OUTDOOR" AndAlso (From dr In VI_Outdoor_Locations.Rows Where dr.Item("sys_loc_code").ToString = .Item("sys_loc_code").ToString Select dr).Count = 0) Then
                AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err108)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.Err108)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Any building_loc_type_code other than OUTDOOR, compared upper-cased, is flagged. An empty
    ''' value is allowed.
    ''' </summary>
    Private Sub ERR79(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            If (Not .IsNull("building_loc_type_code") AndAlso .Item("building_loc_type_code").ToString.ToUpperInvariant() <> "OUTDOOR") Then
                AddError(e.Row, e.Row.Table.Columns("building_loc_type_code"), EddErrors.Err109)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("building_loc_type_code"), EddErrors.Err109)
            End If
        End With
    End Sub


#End Region

End Class
