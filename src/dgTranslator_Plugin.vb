' Reads a comma-separated measurement export, with one row per feature and axis, and turns it into
' one or more sample records in the caller's SampleArray. Translate hands off to dgTranslate,
' which reads the header row to find the columns, then collects every data row into a
' meas_with_index holding the nominal, the limits and one actual per sample. A pass over the rows
' sorted by name gives every row of a feature the X, Y and Z nominals of its group, and then the
' file order is restored through Index. For each sample the actuals are copied in and the features
' are optionally checked against _ValidMeasArray. Each sample that passes validation is sent
' through ExportData.
Imports ErrorsAndEvents
Imports dgBASE_TRANS
Imports System.IO


Public Class dgTranslator_Plugin
    Inherits dgBASE_TRANS.dgBASE_TRANS_Plugin


    ' Include a public Translate method in each Translator Plugin

    Public Overrides Function Translate(ByRef SampleArray() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo) As Integer
        ' SampleArray is passed ByRef, so the resized array, with one entry per sample, reaches
        ' the caller.
        Return dgTranslate(SampleArray)
    End Function



    ''' <summary>
    ''' Adds the row's position in the file and one actual per sample to the measurement type. Index
    ''' lets the list go back into file order after the name sort used to group the XYZ nominals.
    ''' </summary>
    Private Class meas_with_index
        Inherits ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE
        ''' <summary>
        ''' Zero-based count of the data rows with a non-blank Element cell, in file order.
        ''' </summary>
        Public Index As Integer
        ''' <summary>
        ''' Holds the actuals in the same order as lstSampleNames. Blank or unparseable cells hold
        ''' dblNULLVALUE.
        ''' </summary>
        Public lstOfActuals As List(Of Double)
    End Class

    ''' <summary>
    ''' Stored as the actual when a cell is blank or not numeric, so each read cell still adds an
    ''' entry and positional indexing by sample stays aligned.
    ''' </summary>
    Private dblNULLVALUE As Double = 99999999


    ''' <summary>
    ''' Builds every output slot in SampleArray. The caller gets one entry per sample name, or a
    ''' single entry with status -9 when the failure comes before the sample loop.
    ''' </summary>
    Private Function dgTranslate(ByRef SampleArray() As ErrorsAndEvents.Dcs_DataPullSession_ChildInfo) As Integer
        Dim returnVal As Long
        Dim retVal As Object = -1

        ' The proximity limit is an absolute distance of 30. Feature and proximity matches must
        ' each reach 80 percent. A percentage is never below 0, so the in-spec minimum of 0 can
        ' never fail a sample.
        Dim DefaultMaxProximityDistance = 30.0
        Dim DefaultMinPercentProximityMatch = 80.0
        Dim DefaultMinPercentFeatureMatch = 80.0
        Dim DefaultMinPercentInSpecMatch As Double = 0.0
        Dim skipValidation As Boolean = False

        ' Validation is skipped for nominal loads, and also when the first entry of
        ' _ValidMeasArray is Nothing, which is taken to mean there is no master list.
        If defHeader.IsNominal = 1 Or _ValidMeasArray(0) Is Nothing Then 'includes Nominals
            skipValidation = True
        End If


        'variables necessary to validity verification
        Dim cntrFeatureMatch As Integer = 0
        Dim cntrProximityMatch As Integer = 0
        Dim cntrValidInspec As Integer = 0

        Dim SingleOutputFile As Boolean = defHeader.defSINGLEOUTFILE

        ' Stays -1 until the sample loop starts. The exception handler uses this to tell whether
        ' any sample entry exists yet.
        Dim idx_cur_sample As Integer = -1

        '' NEW TRANSLATOR LEVEL VARIABLES  '''''''''''''
        Dim lstMEAS_WITH_IDX As New List(Of meas_with_index)

        Dim str_revFileName As String = IO.Path.GetFileName(_strOrigFileName)

        ' Overwritten with the last write time of Me.FileName inside the sample loop, before it is
        ' stored anywhere.
        Dim parseStartDate As String = File.GetCreationTime(_strOrigFileName)
        ' The only sample of a single-sample file is named after this value. It is recomputed
        ' inside the loop, and the loop copy is used only in the report messages.
        Dim parseSampleID As String = System.IO.Path.GetFileNameWithoutExtension(_strOrigFileName)

        'STANDARD TRANSLATOR LEVEL VARIABLES  & INSTRUMENT CONFIG VARIABLES '''''''''''''
        Dim idx_meas As Integer = -1
        ' Counts the sample cells read on a row, so a row with more cells than sample names stops
        ' at lstSampleNames.Count.
        Dim idx_sample As Integer = -1 'used in Sample iteration

        'DEFINE NEEDED COLUMN INDECES IN INPUT FILE'''''
        Dim idx_col_valtype As Integer = -1
        ' A value of -1 means the header lacks the column. Element, Datum, Property, Nominal, Tol
        ' - and Tol + are required. Actual decides between single-sample and multi-sample mode.
        ' Dev, Check and Out only serve to find where the sample columns start.
        Dim idx_col_meas As Integer = -1
        Dim idx_col_axis As Integer = -1
        Dim idx_col_nominal As Integer = -1
        Dim idx_col_meas_actl As Integer = -1
        Dim idx_col_ldl As Integer = -1
        Dim idx_col_udl As Integer = -1

        Dim idx_col_devn As Integer = -1 ' not required
        Dim idx_col_check As Integer = -1 ' not required
        Dim idx_col_out As Integer = -1

        ' Set when the header has no Actual column. The sample names then come from the header
        ' cells.
        Dim isMultiSamples As Boolean = False
        Dim lstSampleNames As New List(Of String)

        Try


            ' Each line is split on every comma with a plain Split, after all single quotes are
            ' removed, so a comma inside a double-quoted value also starts a new cell.
            Using sr As New StreamReader(Me.FileName)

                ' Only tells the first line, the header, apart from the data lines.
                Dim cntr As Integer = 0
                Dim strLine As String = ""
                While Not sr.EndOfStream
                    Try

                        strLine = sr.ReadLine.Replace("'", "")
                        Dim strArr As String() = strLine.Split(",")

                        'intercept headers ONLY
                        If cntr = 0 Then
                            ' The counter moves on before the width check, so a first line with
                            ' fewer than 9 cells is not retried as a header. The next line is read
                            ' as data with every column index still -1, and indexing with -1
                            ' raises an exception that the outer handler catches.
                            cntr += 1
                            'check header
                            If Not strArr.GetLength(0) >= 9 Then
                                Continue While
                            End If

                            ' Array.IndexOf needs the whole cell to match exactly, with the same
                            ' case. A header cell with surrounding spaces is not found.
                            idx_col_meas = Array.IndexOf(strArr, "Element")
                            idx_col_axis = Array.IndexOf(strArr, "Datum")
                            idx_col_valtype = Array.IndexOf(strArr, "Property")
                            idx_col_nominal = Array.IndexOf(strArr, "Nominal")
                            idx_col_meas_actl = Array.IndexOf(strArr, "Actual")
                            idx_col_ldl = Array.IndexOf(strArr, "Tol -")
                            idx_col_udl = Array.IndexOf(strArr, "Tol +")

                            idx_col_devn = Array.IndexOf(strArr, "Dev")
                            idx_col_check = Array.IndexOf(strArr, "Check")
                            idx_col_out = Array.IndexOf(strArr, "Out")


                            ' Actual is left out of this check because a missing Actual column
                            ' switches the parser to multi-sample mode.
                            If idx_col_meas < 0 Or idx_col_axis < 0 Or idx_col_valtype < 0 Or idx_col_nominal < 0 Or idx_col_ldl < 0 Or idx_col_udl < 0 Then
                                Throw New ApplicationException("HEADERS DO NOT MATCH SPECIFICATION FOR TRANSLATOR. " &
                                                           "('Element','Datum','Property','Nominal','Actual','Tol -','Tol +','Dev','Check','Out')")

                            End If

                            ' With no Actual column, the sample columns start right after Out
                            ' (or after the last named column when there is no Out) and end at
                            ' the first blank header cell. Each name becomes one sample.
                            If idx_col_meas_actl < 0 Then
                                isMultiSamples = True
                                ' For example, with Element through Check in columns 0 to 7 and no
                                ' Out column, idx_col_out becomes 7 and the sample columns start
                                ' at 8.
                                If idx_col_out < 0 Then idx_col_out = {idx_col_meas, idx_col_axis, idx_col_valtype, idx_col_nominal, idx_col_ldl, idx_col_udl, idx_col_devn, idx_col_check}.Max

                                For i = idx_col_out + 1 To strArr.GetUpperBound(0)
                                    If strArr(i).Trim = "" Then Exit For
                                    lstSampleNames.Add(strArr(i).Trim)

                                Next i

                            Else
                                ' A single-sample file gets one sample, named after the file name
                                ' without its extension.
                                lstSampleNames.Add(parseSampleID) 'single sample
                            End If

                            Continue While
                        End If

                        'get measurement data

                        If strArr(idx_col_meas).Trim.Length > 0 Then
                            ' Only reached for a non-blank Element cell. Rows with a blank Element
                            ' add no measure and leave idx_meas unchanged, so Index counts only
                            ' the rows that are kept.
                            idx_meas += 1


                            Dim measure As New meas_with_index
                            measure.lstOfActuals = New List(Of Double)
                            ' MeasDir takes the Property cell. Its X, Y or Z value later decides
                            ' which axis nominal the row supplies.
                            measure.MeasName = strArr(idx_col_meas).Trim
                            measure.MeasDir = strArr(idx_col_valtype).Trim
                            measure.Index = idx_meas
                            'get the nominals
                            measure.nom = _cdbl(strArr(idx_col_nominal), 0.0)
                            measure.udl = _cdbl(strArr(idx_col_udl), 0.0)
                            measure.ldl = _cdbl(strArr(idx_col_ldl), 0.0)

                            If isMultiSamples Then
                                ' Reset for each row. A row with fewer cells than the header gives
                                ' a shorter lstOfActuals, and indexing that list for a later
                                ' sample raises an exception.
                                idx_sample = 0
                                For i = idx_col_out + 1 To strArr.GetUpperBound(0)
                                    idx_sample += 1
                                    If idx_sample > lstSampleNames.Count Then Exit For
                                    measure.lstOfActuals.Add(_cdbl(strArr(i).Trim, dblNULLVALUE))
                                Next i
                            Else
                                ' In single-sample mode the Tol cells are offsets from the
                                ' nominal, and adding nom turns them into absolute limits. For
                                ' example, nom 10 with Tol + 0.5 and Tol - -0.5 gives udl 10.5 and
                                ' ldl 9.5. Multi-sample files keep the cells as they are.
                                measure.lstOfActuals.Add(_cdbl(strArr(idx_col_meas_actl), dblNULLVALUE))
                                'REMOVE DEVIATION FROM NOMINAL
                                measure.udl += measure.nom
                                measure.ldl += measure.nom
                            End If

                            lstMEAS_WITH_IDX.Add(measure)
                        End If

                    Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException

                    End Try

                End While

            End Using


            Dim SortedMeas As ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE()

            ' An empty list throws here, and the outer handler reports that as status -9 on a
            ' single sample entry.
            If lstMEAS_WITH_IDX.Count > 0 Then
                'assign XYZ to all meas items
                Dim xnom As Double = 0.0
                Dim ynom As Double = 0.0
                Dim znom As Double = 0.0
                Dim curMeasName As String = ""
                Dim lastMeasName As String = ""

                ' Sorting by name puts all rows of a feature next to each other, so the loop can
                ' collect the group's X, Y and Z nominals and write them back when the name
                ' changes. List.Sort is not stable, but only the grouping matters here.
                lstMEAS_WITH_IDX.Sort(AddressOf SortByMeasName)

                For Each measure In lstMEAS_WITH_IDX
                    curMeasName = measure.MeasName
                    If lastMeasName = "" Then
                        lastMeasName = curMeasName
                    Else
                        'check if new measNAME

                        If Not curMeasName = lastMeasName Then
                            ' When the name changes, the finished group receives the collected
                            ' nominals. The inner scan finds the group's rows and stops at the
                            ' first different name after them, which works only because the list
                            ' is sorted.
                            Dim groupFound As Integer = -1
                            'retag the last measure 
                            'retag XYZ to measure
                            For Each measure_last In lstMEAS_WITH_IDX
                                If measure_last.MeasName = lastMeasName Then
                                    groupFound = 1 'turn on for the retag of next items(XYZ) only!

                                    measure_last.xnom = xnom
                                    measure_last.ynom = ynom
                                    measure_last.znom = znom
                                End If

                                If measure_last.MeasName <> lastMeasName And groupFound = 1 Then Exit For

                            Next

                            ' Any axis that the next group has no row for stays 0.
                            xnom = 0.0
                            ynom = 0.0
                            znom = 0.0
                            lastMeasName = curMeasName
                        End If
                    End If

                    ' Property values other than X, Y or Z add no axis nominal. If a group has two
                    ' rows for the same axis, the later one in sort order wins.
                    Select Case measure.MeasDir.ToUpper
                        Case "X"
                            xnom = measure.nom
                        Case "Y"
                            ynom = measure.nom
                        Case "Z"
                            znom = measure.nom
                    End Select

                Next

                'last ones
                For Each measure In lstMEAS_WITH_IDX
                    ' The loop never sees a name change after the last group, so that group's rows
                    ' are filled here from the values still held.
                    If measure.MeasName = curMeasName Then
                        measure.xnom = xnom
                        measure.ynom = ynom
                        measure.znom = znom

                    End If
                Next

                ' Puts the measures back in the row order of the input file.
                lstMEAS_WITH_IDX.Sort(AddressOf SortByIndex)
            Else
                Throw New Exception("No measures read from file")
            End If

            ' MEASTYPE is a class, since meas_with_index inherits from it. SortedMeas and each
            ' arrMeas therefore hold references to the same objects, and setting actl through
            ' arrMeas updates SortedMeas for the current sample.
            SortedMeas = lstMEAS_WITH_IDX.ToArray


            ' One pass per sample name, indexing SampleArray and each measure's lstOfActuals.
            For idx_cur_sample = 0 To lstSampleNames.Count - 1

                ' Reset for each sample, so a failed sample does not block the export of the next
                ' one.
                returnVal = 0

                'redim sample array
                ReDim Preserve SampleArray(idx_cur_sample)
                'set default
                SampleArray(idx_cur_sample) = New Dcs_DataPullSession_ChildInfo
                ' Stays Invalid until this sample's measures have their actuals.
                SampleArray(idx_cur_sample).TranslationStartDateTime = Now()
                SampleArray(idx_cur_sample).TranslationEndDateTime = Now()
                SampleArray(idx_cur_sample).FileFormatValidity = "Invalid"


                'initialize with the File SessionID
                SampleArray(idx_cur_sample).DPSessionParentID = _Sessionid

                SampleArray(idx_cur_sample).InitChild(ConnString)

                'set translator level settings
                If _HeaderRec.IsNominal = 1 Then
                    SampleArray(idx_cur_sample).LoadType = "Nominal"
                Else
                    SampleArray(idx_cur_sample).LoadType = "Actual"
                End If

                ' The sample's date and ID are taken from Me.FileName here. The sequence number
                ' comes from lstSampleNames.
                parseStartDate = File.GetLastWriteTime(Me.FileName).ToString
                parseSampleID = IO.Path.GetFileNameWithoutExtension(Me.FileName)

                Dim arrMeas As ErrorsAndEvents.Dcs_DataPullSessionInfo.MEASTYPE() = lstMEAS_WITH_IDX.ToArray
                For ix = 0 To arrMeas.GetUpperBound(0)
                    ' Each measure's actual for this sample is picked by position. Because of the
                    ' NULL default, a blank cell still supplies a value.
                    arrMeas(ix).actl = lstMEAS_WITH_IDX(ix).lstOfActuals(idx_cur_sample)
                Next

                SampleArray(idx_cur_sample).FileFormatValidity = "Valid"
                ' Counts every measure, including those whose actual is the NULL default.
                SampleArray(idx_cur_sample).FeaturesRead = SortedMeas.GetLength(0)

                If Not skipValidation Then

                    'initialize
                    cntrFeatureMatch = 0
                    cntrProximityMatch = 0
                    cntrValidInspec = 0

                    'determine valid measures
                    For i = 0 To UBound(SortedMeas)
                        ' The flags are reset for each sample because the same SortedMeas objects
                        ' are reused across samples.
                        SortedMeas(i).valid_featmatch = 0
                        SortedMeas(i).valid_proximity = 0
                        SortedMeas(i).valid_InSpec = 0
                        ' The match key is the name and direction joined by an underscore, so
                        ' HOLE1 with Property X gives HOLE1_X. The first master entry with that
                        ' key is used, and Exit For ends the search.
                        For k = 0 To UBound(_ValidMeasArray)

                            'CONSIDER DIRECTION(XYZ)
                            If SortedMeas(i).MeasName & "_" & SortedMeas(i).MeasDir = _ValidMeasArray(k).MeasName & "_" & _ValidMeasArray(k).MeasDir Then
                                SortedMeas(i).valid_featmatch = 1
                                cntrFeatureMatch += 1
                                ' An absolute distance between the actual and the master
                                ' nominal, not a percentage.
                                If Math.Abs(SortedMeas(i).actl - _ValidMeasArray(k).nom) < DefaultMaxProximityDistance Then
                                    SortedMeas(i).valid_proximity = 1
                                    cntrProximityMatch += 1
                                End If

                                ' The limits are inclusive and come from the master entry, not
                                ' from the file's own Tol columns.
                                If SortedMeas(i).actl <= _ValidMeasArray(k).udl And SortedMeas(i).actl >= _ValidMeasArray(k).ldl Then
                                    SortedMeas(i).valid_InSpec = 1
                                    cntrValidInspec += 1
                                End If
                                Exit For
                            End If
                        Next
                    Next

                    SampleArray(idx_cur_sample).NumNominals = _ValidMeasArray.Length
                    ' Percentages are taken over the master count, so file features missing from
                    ' the master do not lower them. For example, 50 master features with 42
                    ' matched and 40 close gives 84 and 80, which passes both 80 checks. Duplicate
                    ' file rows with the same key are each counted.
                    SampleArray(idx_cur_sample).PercentFeatureMatch = cntrFeatureMatch / _ValidMeasArray.Length * 100
                    SampleArray(idx_cur_sample).PercentInSpecMatch = cntrValidInspec / _ValidMeasArray.Length * 100
                    SampleArray(idx_cur_sample).PercentProximityMatch = cntrProximityMatch / _ValidMeasArray.Length * 100
                    SampleArray(idx_cur_sample).NumFeatureMatch = cntrFeatureMatch
                    SampleArray(idx_cur_sample).NumProximityMatch = cntrProximityMatch
                    SampleArray(idx_cur_sample).NumInSpecMatch = cntrValidInspec


                    ' The checks run in order and only the first failure is reported. The codes
                    ' -2, -3 and -4 all skip the export step below.
                    If SampleArray(idx_cur_sample).PercentFeatureMatch < DefaultMinPercentFeatureMatch Then
                        returnVal = -2
                        SampleArray(idx_cur_sample).ReportSentMessage = " SampleID: [" & parseSampleID & "] - Failed MeasName Validation."
                    ElseIf SampleArray(idx_cur_sample).PercentProximityMatch < DefaultMinPercentProximityMatch Then
                        returnVal = -3
                        SampleArray(idx_cur_sample).ReportSentMessage = " SampleID: [" & parseSampleID & "] - Failed Proximity Validation."
                    ElseIf SampleArray(idx_cur_sample).PercentInSpecMatch < DefaultMinPercentInSpecMatch Then
                        returnVal = -4
                        SampleArray(idx_cur_sample).ReportSentMessage = " SampleID: [" & parseSampleID & "] - Failed SpecLimit Validation."
                    End If
                End If


                '''''''''''''''''

                SampleArray(idx_cur_sample).TranslationEndDateTime = Now()
                ' Holds the file's last write time as text.
                SampleArray(idx_cur_sample).S_DateTime = parseStartDate
                SampleArray(idx_cur_sample).S_SequenceNumber = lstSampleNames(idx_cur_sample)


                ' After validation returnVal is 0, -2, -3 or -4, so only a passing or skipped
                ' validation reaches the export.
                If returnVal > -2 Then
                    returnVal = ExportData(SampleArray, SortedMeas,
                                           SampleArray(idx_cur_sample).S_SequenceNumber, SampleArray(idx_cur_sample).S_DateTime,
                                           defHeader,
                                           LogFile, OriginalFileName,
                                           ConnString, SingleOutputFile)

                    ' For actual loads, a result of 0 or less is reported as a possible duplicate
                    ' and stored as Status. Nominal loads get Status 1 whatever ExportData
                    ' returns.
                    If returnVal <= 0 And defHeader.IsNominal = 0 Then 'excludes Nominals
                        SampleArray(idx_cur_sample).ReportSentMessage = " SampleID: [" & parseSampleID & "] -Data not inserted to database. Possible duplicate file."
                        SampleArray(idx_cur_sample).Status = returnVal
                    Else
                        SampleArray(idx_cur_sample).Status = 1
                    End If

                    'export to db2csv
                    If defHeader.IsNominal = 1 Then
                        ' Nominal loads also write a copy named after the original file with .NOM
                        ' added. Actual loads do the same with .ACTL, but only when
                        ' _ValidationRule_ID is 2 or more.
                        ExportData_DB2CSV(SampleArray, SortedMeas,
                                          SampleArray(idx_cur_sample).S_SequenceNumber, SampleArray(idx_cur_sample).S_DateTime,
                                          defHeader,
                                          LogFile, _strOrigFileName, _strOrigFileName & ".NOM") 'append with string for nominal text status of file
                    End If
                    If defHeader.IsNominal = 0 And _ValidationRule_ID >= 2 Then
                        ExportData_DB2CSV(SampleArray, SortedMeas,
                                          SampleArray(idx_cur_sample).S_SequenceNumber, SampleArray(idx_cur_sample).S_DateTime,
                                          defHeader,
                                          LogFile, _strOrigFileName, _strOrigFileName & ".ACTL") 'append with string for nominal text status of file
                    End If



                    SampleArray(idx_cur_sample).LoadEndDateTime = Now()
                    ' Records the value that ExportData returned.
                    SampleArray(idx_cur_sample).FeaturesLoaded = returnVal

                    retVal = returnVal
                Else
                    ' A sample that failed validation stores its negative code as Status, and
                    ' LoadEndDateTime is left unset.
                    SampleArray(idx_cur_sample).Status = returnVal

                End If

                If returnVal > 0 Then
                    retVal = returnVal 'Pass to the session.
                End If

                ' A nominal load processes only the first sample, even when the header lists
                ' several.
                If defHeader.IsNominal <> 0 Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            ' A failure before the sample loop still reports one sample.
            If idx_cur_sample < 0 Then
                ' Otherwise the sample being processed when the error happened gets status -9 and
                ' the message, replacing any status it already had.
                idx_cur_sample = 0
                ReDim Preserve SampleArray(0)
                SampleArray(0) = New Dcs_DataPullSession_ChildInfo
            End If
            SampleArray(idx_cur_sample).TranslationEndDateTime = Date.Now
            SampleArray(idx_cur_sample).LoadEndDateTime = Date.Now
            SampleArray(idx_cur_sample).Status = -9
            SampleArray(idx_cur_sample).ReportSentMessage = "File could not be read:" & FileName & "| error: " & ex.Message
        End Try

        ' The result is the last sample's returnVal. After an exception it is whatever returnVal
        ' held at that moment, which is 0 when the failure came before any sample.
        retVal = returnVal
        Return retVal
    End Function


    'A function that will parse a comma delimited file 
    'and correctly handle the case where a value is surrounded by double quotes.
    Public Function ParseCommaDelimitedWithQuotes(ByVal filename As String) As Boolean

        ' TextFieldParser with HasFieldsEnclosedInQuotes keeps a comma inside double quotes within
        ' its field, unlike the Split used in dgTranslate.
        Using MyReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(filename)
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(",")
            MyReader.HasFieldsEnclosedInQuotes = True


            Dim currentRow As String()

            'Loop through all fields in the file. 
            While Not MyReader.EndOfData
                Try
                    ' The function reports only whether every line parses: False at the first line
                    ' the parser rejects as malformed, True otherwise.
                    currentRow = MyReader.ReadFields()
                    Dim currentField As String
                    For Each currentField In currentRow
                        If String.IsNullOrEmpty(currentField) Then
                        End If
                    Next
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    Return False
                End Try
            End While
        End Using
        Return True
    End Function


    ''' <summary>
    ''' Callers pass cells produced by String.Split, which are never Nothing, so the Trim calls
    ''' always have a string to work on.
    ''' </summary>
    Private Function _cdbl(str As String, defval As Double) As Double
        Dim dbl As Double = defval
        ' Blank or whitespace input returns defval. Otherwise the trimmed text goes through
        ' Double.TryParse with the current culture, and text that does not parse returns defval.
        If str.Trim = "" Then Return dbl
        If Not Double.TryParse(str.Trim, dbl) Then dbl = defval
        Return dbl
    End Function

    ''' <summary>
    ''' A culture-aware comparison. It only has to bring equal names together for the grouping pass.
    ''' </summary>
    Private Shared Function SortByMeasName(x As meas_with_index, y As meas_with_index) As Integer
        Return x.MeasName.CompareTo(y.MeasName)
    End Function

    ''' <summary>
    ''' Each measure has a unique Index, so this restores the exact row order.
    ''' </summary>
    Private Shared Function SortByIndex(x As meas_with_index, y As meas_with_index) As Integer
        Return x.Index.CompareTo(y.Index)
    End Function

End Class
