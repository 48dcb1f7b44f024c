' Translates a tab-separated measurement export into Dcs_DataPullSession_ChildInfo samples, one
' for each data row read, and passes each sample's measurements to ExportData. Translate calls
' DCSTRANS_PERCEPTRON_LANRERIA, which first scans for the header row and maps every "<kind>
' <feature> <axis>" column label to column indexes in a PERCEP_DATA_FEAT_obj per feature. It then
' reads the remaining lines as data rows. For each row it builds meas_with_index entries through
' _cdbl, groups them by feature name to fill xnom, ynom and znom, and restores column order
' through Index. Unless nominal mode applies, it scores the entries against _ValidMeasArray before
' exporting. Status lines logged through AddStatusLog are also collected in the shared LoggingSB,
' whose text becomes the last sample's ReportSentMessage.
Imports System.IO
Imports ErrorsAndEvents
Imports PluginInterface
Imports System.Text


Public Class dgPERCEPTRON_LANRERIA_Plugin
    Inherits dgBASE_TRANS.dgBASE_TRANS_Plugin

    ''' <summary>
    ''' Default actual value given by _cdbl when a row's actual cell is blank or not numeric. If the
    ''' measurement matches a reference entry, this value is offset by the reference nominal like
    ''' any other actual, so it lands far outside the proximity limit.
    ''' </summary>
    Private dblNULLVALUE As Double = 99999999.0R
    ''' <summary>
    ''' Collects every line passed to AddStatusLog on this instance, timestamped unless marked
    ''' NODATE. Nothing in this class clears it, so it keeps lines from earlier Translate calls on
    ''' the same instance. Its text becomes the last sample's ReportSentMessage.
    ''' </summary>
    Private LoggingSB As New System.Text.StringBuilder

    ''' <summary>
    ''' Per-feature map of column positions, not values: each field holds the index of the header
    ''' column whose label named that kind and axis. A field never assigned stays 0, which the row
    ''' loop treats as no column. Nominal and spec fields are read only when above 0, and actual
    ''' fields only when at or past headerlimit.
    ''' </summary>
    Private Structure PERCEP_DATA_FEAT_obj
        Dim featname As String
        Dim pos_x As Integer
        Dim pos_y As Integer
        Dim pos_z As Integer

        Dim act_x As Integer
        Dim act_y As Integer
        Dim act_z As Integer
        Dim dev_x As Integer
        Dim dev_y As Integer
        Dim dev_z As Integer

        Dim nom_x As Integer
        Dim nom_y As Integer
        Dim nom_z As Integer
        Dim usl_x As Integer
        Dim usl_y As Integer
        Dim usl_z As Integer
        Dim lsl_x As Integer
        Dim lsl_y As Integer
        Dim lsl_z As Integer

        ''' <summary>
        ''' The D slot is shared by the D, GAP and FLUSH axis labels; if a feature has more than one
        ''' of them for the same kind, the rightmost column wins.
        ''' </summary>
        Dim nom_d As Integer
        Dim act_d As Integer
        Dim dev_d As Integer
        Dim usl_d As Integer
        Dim lsl_d As Integer

        ''' <summary>
        ''' DIAMETER columns; their measurements are emitted with MeasDir "DIA".
        ''' </summary>
        Dim act_dia As Integer
        Dim dev_dia As Integer
        Dim nom_dia As Integer
        Dim usl_dia As Integer
        Dim lsl_dia As Integer
    End Structure

    ''' <summary>
    ''' A MEASTYPE that remembers its creation order within a row. The row loop sorts by MeasName to
    ''' gather each feature's X, Y and Z nominals, then sorts back on Index so the final array
    ''' follows the header's column order. Because this is a class, entries changed inside For Each
    ''' loops are changed in the list itself.
    ''' </summary>
    Private Class meas_with_index
        Inherits Dcs_DataPullSessionInfo.MEASTYPE
        Public Index As Integer
    End Class


    ''' <summary>
    ''' Writes szStatus to the log file through dcs_Stdio at LogLevel and also appends it to
    ''' LoggingSB. A status beginning with NODATE is appended with that prefix removed and no
    ''' timestamp, so "NODATE  Done" becomes "Done". Any other status is prefixed with the current
    ''' time as MM-dd-yy HH:mm:ss and a bar. Always returns an empty string.
    ''' </summary>
    Private Function AddStatusLog(ByVal szStatus As String, ByVal logfile As String, Optional ByVal LogLevel As dcs_Stdio.dcsLogLevel = dcs_Stdio.dcsLogLevel.minimal, Optional ByVal overrideLevel As dcs_Stdio.dcsLogLevel = dcs_Stdio.dcsLogLevel.minimal) As String

        dcs_Stdio.AddStatusLog(szStatus, logfile, LogLevel)
        If szStatus.StartsWith("NODATE") Then
            LoggingSB.AppendLine(szStatus.Substring("NODATE".Length).Trim)
        Else
            LoggingSB.AppendLine(Date.Now.ToString("MM-dd-yy HH:mm:ss") & " | " & szStatus.Trim)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Plugin entry point; the whole translation, including its return code, comes from
    ''' DCSTRANS_PERCEPTRON_LANRERIA. SampleArray is ByRef because the translator resizes it.
    ''' </summary>
    Public Overrides Function Translate(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer
        Return DCSTRANS_PERCEPTRON_LANRERIA(SampleArray)
    End Function

    ''' <summary>
    ''' Returns -95 when there is no reference list, and the default 0 when the header checks end
    ''' the run early. Otherwise it returns the temp_id of the last row handled: the ExportData
    ''' result, a validation code of -2, -3 or -4, or, after an error, whatever temp_id held at that
    ''' point.
    ''' </summary>
    Private Function DCSTRANS_PERCEPTRON_LANRERIA(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer
        Dim strVersion As String = "2.0.0"
        Dim temp_id As Long
        Dim insertedrecords As Integer = -1


        AddStatusLog("DCSTRANS_PERCEPTRON_LANRERIA_4:v." & strVersion, LogFile)

        ' Validation thresholds: a matched actual counts as near when it is less than 30 from the
        ' reference nominal, and the feature-match and proximity percentages must each reach 80 to
        ' pass. The in-spec limit is 0, and a percentage is never below 0, so the spec-limit
        ' rejection further down does not fire with this value.
        Dim dblProximityLimit As Double = 30.0F
        Dim dblProximityRatio As Double = 80.0F
        Dim dblFeatureMatchRatio As Double = 80.0F
        ' When set, rows are loaded without comparing against _ValidMeasArray. It is set for a
        ' nominal header, or when the first reference entry is Nothing.
        Dim usenominals As Boolean = False
        Dim dblRule_ValidateSpecLimit As Double = 0.0F
        Dim boolnomreported As Boolean = False


        If defHeader.IsNominal = 1 Then
            usenominals = True
        End If

        'Handle Parameters
        Dim fields() As String

        Dim tok_act As String
        Dim tok_dev As String
        Dim tok_usl As String
        Dim tok_lsl As String
        Dim tok_nom As String
        Dim tok_urange As String
        Dim tok_lrange As String
        Dim tok_palletid As String
        Dim tok_pallet As String
        Dim tok_gauge As String

        Dim boolseparatefiles As Boolean

        Dim intValidFeatureCount As Integer
        Dim intInSpecCount As Integer
        Dim intProximityCount As Integer

        Dim ixmonth As Integer
        Dim ixyear As Integer
        Dim ixday As Integer
        Dim ixhour As Integer
        Dim ixminute As Integer
        Dim ixseconds As Integer
        Dim ixpallet As Integer
        Dim ixgauge As Integer

        Dim headerlimit As Integer
        Dim TextChunk As String
        Dim jj As Integer
        Dim iy, ix As Integer
        Dim SampleTime As Date
        Dim objP As PERCEP_DATA_FEAT_obj
        Dim newmeas As meas_with_index

        Dim snglistvalid() As Dcs_DataPullSessionInfo.MEASTYPE
        Dim sortedMeaslist As List(Of meas_with_index)
        Dim ruleid As Integer

        Dim permeasind, tempind1 As Integer
        Dim cnt As Integer

        Dim LastMeasNameHdr As String
        Dim MeasLabelStart As Integer

        ' With no reference list the method returns -95 before opening the file or touching
        ' SampleArray.
        If _ValidMeasArray Is Nothing Then
            AddStatusLog("  DLL loaded without parameters, exiting.", LogFile)
            Return -95
        End If

        If _ValidMeasArray(0) Is Nothing Then
            usenominals = True
        End If

        intValidFeatureCount = 0
        intInSpecCount = 0
        intProximityCount = 0

        ' -1 marks a column not yet found. The header scan replaces these, and ixpallet and
        ' ixgauge are then fixed at columns 0 and 1.
        ixpallet = -1
        ixgauge = -1
        ixmonth = -1
        ixyear = -1
        ixday = -1
        ixhour = -1
        ixminute = -1
        ixseconds = -1
        MeasLabelStart = -1

        boolseparatefiles = Convert.ToBoolean(defHeader.defSINGLEOUTFILE)

        ' Kind prefixes are matched, upper-cased, against the first word of each measurement
        ' label: A maps to the act_ fields, D to dev_, B to nom_, US to usl_ and LS to lsl_.
        tok_act = "A"
        tok_dev = "D"
        tok_usl = "US"
        tok_lsl = "LS"
        tok_nom = "B"
        tok_urange = "UR"
        tok_lrange = "LR"
        tok_palletid = "Pallet-ID"

        Dim bulkInsert As Boolean
        bulkInsert = True

        tok_gauge = "GAUGE ID" & vbTab & "JSN"
        tok_pallet = "FIXTURE"

        Dim arAuxHeaders As New ArrayList
        Dim headerList As New ArrayList
        Dim arValueList As New ArrayList
        Dim arPERCEP_DATA_FEATURES As New ArrayList
        Dim arFeatureDefNames As New ArrayList
        Dim arMeasNames As New ArrayList
        headerlimit = -1
        sortedMeaslist = New List(Of meas_with_index)

        Dim asFileName As String
        asFileName = _strOrigFileName.Substring(Replace(_strOrigFileName, "/", "\").LastIndexOf("\") + 1)

        Dim arraycounter As Integer = -1

        Dim sampleid As String
        Dim datajoinchar As String

        ' Both the header and data rows are split on tabs; the comma-prefixed lines skipped below
        ' are not parsed at all.
        datajoinchar = vbTab

        cnt = 0
        Dim boolDataStart As Boolean
        boolDataStart = False
        Try
            arAuxHeaders.Clear()

            ' The header scan reads lines until one passes the MO test, then leaves its loop with
            ' the reader positioned after that line. Both loops share this one reader.
            Using srInputFile As StreamReader = New StreamReader(FileName)
                Do While srInputFile.EndOfStream = False
                    TextChunk = srInputFile.ReadLine
                    If TextChunk.Trim = "" Then
                        Continue Do
                    End If

                    ' Before the header, lines beginning with two commas are skipped; the data
                    ' loop further down skips only lines beginning with three.
                    If TextChunk.Trim.StartsWith(",,") Then
                        Continue Do
                    Else
                        'Beginning of the table here
                        If Not boolDataStart Then
                            ' Any non-blank line is treated as a possible header. Only one with MO
                            ' at index 2 or later is accepted; earlier lines are skipped.
                            fields = TextChunk.Split(datajoinchar)
                            'DAY,MO,YR,TYPE,DUTT,PLATENO,REGNO,HR,MIN,SEC,LOTNO,OPNO,
                            'PARTNO,SERNO,A X,A Y,A Z,A D,B X,B Y,B Z,B D,D X,D Y,D Z,D D,
                            ixmonth = Array.IndexOf(fields, "MO")
                            ixyear = Array.IndexOf(fields, "YR")
                            ixday = Array.IndexOf(fields, "DAY")
                            ixhour = Array.IndexOf(fields, "HR")
                            ixminute = Array.IndexOf(fields, "MIN")
                            ixseconds = Array.IndexOf(fields, "SEC")
                            ' The first line holding a label such as "A F1 X" fixes headerlimit at
                            ' that label's column and MeasLabelStart one column before it, even
                            ' when that line is not the one accepted as header. Only the A, B and
                            ' D prefixes are tested here, so US and LS columns are mapped only if
                            ' they sit after the first such label.
                            If MeasLabelStart < 0 Then
                                For ix = 0 To fields.GetUpperBound(0)
                                    LastMeasNameHdr = fields(ix).Trim
                                    If LastMeasNameHdr.Length > 1 AndAlso (LastMeasNameHdr(1) = " " And _
                                        (LastMeasNameHdr(0) = "A" Or LastMeasNameHdr(0) = "B" Or LastMeasNameHdr(0) = "D")) Then
                                        MeasLabelStart = ix - 1
                                        headerlimit = ix
                                        Exit For
                                    End If
                                Next
                            End If

                            ' MO at index 0 or 1, or absent (-1), rejects the line. Once a line is
                            ' accepted, the pallet and gauge columns are fixed at 0 and 1 whatever
                            ' their labels.
                            If ixmonth > 1 Then
                                boolDataStart = True

                                ixpallet = 0
                                ixgauge = 1
                                'Pickup the header fields in this following loop
                                For jj = ixseconds + 1 To MeasLabelStart - 1
                                    cnt += 1
                                    headerList.Add(fields(jj).Trim)
                                    arAuxHeaders.Add(fields(jj))

                                    If cnt >= 10 Then
                                        Exit For
                                    End If
                                Next
                                'These following loop finds and stash the PERCEP_DATA_FEAT_obj for each meas
                                If headerlimit < 0 Then
                                    Throw New Exception("Invalid file format.")
                                End If

                                Dim posfldend As Integer = -1
                                ' Every column from headerlimit on is parsed as kind, feature name
                                ' and axis separated by single spaces. Labels that do not split
                                ' into exactly three parts are ignored, while a double space
                                ' yields an empty feature name.
                                For jj = headerlimit To fields.Length - 1
                                    If fields(jj).Length > 0 Then
                                        Dim tempmeasarr() As String
                                        tempmeasarr = fields(jj).Split(" ")
                                        If tempmeasarr.GetLength(0) = 3 Then
                                            ' arFeatureDefNames and arPERCEP_DATA_FEATURES are
                                            ' parallel lists, so a name's index in the first finds
                                            ' its column map in the second.
                                            tempind1 = arFeatureDefNames.IndexOf(tempmeasarr(1))
                                            'Does this meas name already exist in our list?
                                            If tempind1 > -1 Then
                                                objP = arPERCEP_DATA_FEATURES(tempind1)
                                            Else
                                                'New meas name, add to list of names and add new obj to PERCEP_DATA_FEATURES
                                                arFeatureDefNames.Add(tempmeasarr(1))

                                                objP = New PERCEP_DATA_FEAT_obj
                                                objP.featname = tempmeasarr(1)
                                                arPERCEP_DATA_FEATURES.Add(objP)
                                                tempind1 = arPERCEP_DATA_FEATURES.Count - 1
                                                objP = arPERCEP_DATA_FEATURES(tempind1)
                                            End If

                                            'tempmeasarr(0): meas type (A, B)
                                            Select Case tempmeasarr(0).ToUpper
                                                ' An unknown kind or axis records nothing. The
                                                ' feature name has already been registered, though,
                                                ' leaving an all-zero map that yields no
                                                ' measurements.
                                                Case tok_act
                                                    Select Case tempmeasarr(2).ToUpper
                                                        Case "X"
                                                            objP.act_x = jj
                                                        Case "Y"
                                                            objP.act_y = jj
                                                        Case "Z"
                                                            objP.act_z = jj
                                                        Case "D", "GAP", "FLUSH"
                                                            objP.act_d = jj
                                                        Case "DIAMETER"
                                                            objP.act_dia = jj
                                                    End Select
                                                Case tok_dev
                                                    Select Case tempmeasarr(2).ToUpper
                                                        Case "X"
                                                            objP.dev_x = jj
                                                        Case "Y"
                                                            objP.dev_y = jj
                                                        Case "Z"
                                                            objP.dev_z = jj
                                                        Case "D", "GAP", "FLUSH"
                                                            objP.dev_d = jj
                                                        Case "DIAMETER"
                                                            objP.dev_dia = jj
                                                    End Select
                                                Case tok_nom
                                                    Select Case tempmeasarr(2).ToUpper
                                                        Case "X"
                                                            objP.nom_x = jj
                                                        Case "Y"
                                                            objP.nom_y = jj
                                                        Case "Z"
                                                            objP.nom_z = jj
                                                        Case "D", "GAP", "FLUSH"
                                                            objP.nom_d = jj
                                                        Case "DIAMETER"
                                                            objP.nom_dia = jj
                                                    End Select
                                                Case tok_usl
                                                    Select Case tempmeasarr(2).ToUpper
                                                        Case "X"
                                                            objP.usl_x = jj
                                                        Case "Y"
                                                            objP.usl_y = jj
                                                        Case "Z"
                                                            objP.usl_z = jj
                                                        Case "D", "GAP", "FLUSH"
                                                            objP.usl_d = jj
                                                        Case "DIAMETER"
                                                            objP.usl_dia = jj
                                                    End Select
                                                Case tok_lsl
                                                    Select Case tempmeasarr(2).ToUpper
                                                        Case "X"
                                                            objP.lsl_x = jj
                                                        Case "Y"
                                                            objP.lsl_y = jj
                                                        Case "Z"
                                                            objP.lsl_z = jj
                                                        Case "D", "GAP", "FLUSH"
                                                            objP.lsl_d = jj
                                                        Case "DIAMETER"
                                                            objP.lsl_dia = jj
                                                    End Select
                                            End Select

                                            ' PERCEP_DATA_FEAT_obj is a structure, so objP is a
                                            ' copy taken out of the ArrayList. Without writing it
                                            ' back here, the column indexes just set would be
                                            ' lost.
                                            arPERCEP_DATA_FEATURES(tempind1) = objP

                                        End If
                                    End If
                                Next

                                ' Leaving the loop here means the header line has been consumed,
                                ' so the next ReadLine in the data loop returns the line after it.
                                Exit Do

                            End If
                        End If
                    End If
                Loop
                AddStatusLog("arPERCEP_DATA_FEATURES.count:" & arPERCEP_DATA_FEATURES.Count, LogFile, dcs_Stdio.dcsLogLevel.veryverbose)

                ' These checks leave with the function's default value 0, with no sample added and
                ' nothing copied from LoggingSB. Comparing the first feature name with Nothing
                ' matches an empty name, as produced by a label like "A  X". Fewer than 8
                ' auxiliary headers also ends the translation.
                If arPERCEP_DATA_FEATURES.Count = 0 Then
                    'no data to process, return
                    Exit Function
                ElseIf arFeatureDefNames(0) = Nothing Then
                    'no data to process, return
                    Exit Function
                ElseIf arAuxHeaders.Count < 8 Then
                    'less than 8 headers, invalid perceptron transformation
                    Exit Function
                End If

                permeasind = -1
                'here's where the table begins
                If Not srInputFile.EndOfStream Then
                    Do While Not srInputFile.EndOfStream
                        TextChunk = srInputFile.ReadLine
                        'This skips the blank lines in between runs
                        If TextChunk.Trim.Length = 0 Then
                            Continue Do
                        End If

                        ' Every other non-blank line becomes a new sample, even one later rejected
                        ' by validation. ReDim Preserve grows SampleArray by one entry, so earlier
                        ' samples are kept.
                        If TextChunk.Trim.StartsWith(",,,") Then
                            Continue Do
                        Else
                            temp_id = 0
                            ' arraycounter starts at -1, so the first sample lands at index 0 and
                            ' replaces whatever the caller had there.
                            arraycounter += 1
                            arValueList.Clear()
                            ReDim Preserve SampleArray(arraycounter)
                            SampleArray(arraycounter) = New Dcs_DataPullSession_ChildInfo
                            SampleArray(arraycounter).TranslationStartDateTime = Now
                            SampleArray(arraycounter).TranslationEndDateTime = Now
                            ' The sample starts as Invalid and only becomes Valid once its
                            ' measurement list is built. A row that throws before then stays
                            ' Invalid alongside the -9 status.
                            SampleArray(arraycounter).FileFormatValidity = "Invalid"
                            SampleArray(arraycounter).DPSessionParentID = _Sessionid
                            SampleArray(arraycounter).InitChild(ConnString)
                            ' LoadType follows _HeaderRec, whereas the nominal decisions elsewhere
                            ' read defHeader.
                            If _HeaderRec.IsNominal = 1 Then
                                SampleArray(arraycounter).LoadType = "Nominal"
                            Else
                                SampleArray(arraycounter).LoadType = "Actual"
                            End If

                            fields = TextChunk.Split(datajoinchar)
                            ' The sample ID is always column 1. The sample time is built from the
                            ' date and time columns found in the header; a non-numeric or
                            ' out-of-range part throws, which gives this sample status -9 and
                            ' stops reading the file.
                            sampleid = fields(ixgauge).Trim

                            SampleTime = New Date(fields(ixyear), fields(ixmonth), fields(ixday), fields(ixhour), fields(ixminute), fields(ixseconds))

                            cnt = 0
                            For jj = ixseconds + 1 To MeasLabelStart - 1
                                cnt += 1
                                arValueList.Add(fields(jj).Trim)
                                If cnt >= 10 Then
                                    Exit For
                                End If
                            Next

                            '----------------------------------------------
                            permeasind = -1
                            ' Measurements are emitted feature by feature in header order and,
                            ' within a feature, in the order X, Y, Z, D, DIA, with permeasind
                            ' counting them from 0 as their Index. Example: nominal 10.0, US 0.5
                            ' and LS -0.5 give nom 10.0, udl 10.5 and ldl 9.5, since both limits
                            ' are offsets added to the nominal. A missing nominal or limit column
                            ' (index 0) counts as 0.
                            sortedMeaslist.Clear()
                            Try
                                For Each objP In arPERCEP_DATA_FEATURES
                                    ' Empty feature names are skipped here; only an empty first
                                    ' name ends the translation in the checks above.
                                    If String.IsNullOrEmpty(objP.featname) Then
                                        Continue For
                                    End If

                                    ' An unset actual index is 0, so this test skips it only when
                                    ' headerlimit is above 0.
                                    If objP.act_x >= headerlimit Then
                                        permeasind += 1
                                        newmeas = New meas_with_index
                                        newmeas.MeasName = objP.featname
                                        newmeas.MeasDir = "X"
                                        ' _cdbl yields dblNULLVALUE for a blank or non-numeric
                                        ' actual, so the measurement is still emitted.
                                        newmeas.actl = _cdbl(fields(objP.act_x), dblNULLVALUE)
                                        newmeas.nom = _cdbl(If(objP.nom_x > 0, fields(objP.nom_x), ""), 0.0)
                                        newmeas.udl = newmeas.nom + _cdbl(If(objP.usl_x > 0, fields(objP.usl_x), ""), 0.0)
                                        newmeas.ldl = newmeas.nom + _cdbl(If(objP.lsl_x > 0, fields(objP.lsl_x), ""), 0.0)
                                        newmeas.Index = permeasind
                                        sortedMeaslist.Add(newmeas)
                                    End If
                                    If objP.act_y >= headerlimit Then
                                        permeasind += 1
                                        newmeas = New meas_with_index
                                        newmeas.MeasName = objP.featname
                                        newmeas.MeasDir = "Y"
                                        newmeas.actl = _cdbl(fields(objP.act_y), dblNULLVALUE)
                                        newmeas.nom = _cdbl(If(objP.nom_y > 0, fields(objP.nom_y), ""), 0.0)
                                        newmeas.udl = newmeas.nom + _cdbl(If(objP.usl_y > 0, fields(objP.usl_y), ""), 0.0)
                                        newmeas.ldl = newmeas.nom + _cdbl(If(objP.lsl_y > 0, fields(objP.lsl_y), ""), 0.0)
                                        newmeas.Index = permeasind
                                        sortedMeaslist.Add(newmeas)
                                    End If
                                    If objP.act_z >= headerlimit Then
                                        permeasind += 1
                                        newmeas = New meas_with_index
                                        newmeas.MeasName = objP.featname
                                        newmeas.MeasDir = "Z"
                                        newmeas.actl = _cdbl(fields(objP.act_z), dblNULLVALUE)
                                        newmeas.nom = _cdbl(If(objP.nom_z > 0, fields(objP.nom_z), ""), 0.0)
                                        newmeas.udl = newmeas.nom + _cdbl(If(objP.usl_z > 0, fields(objP.usl_z), ""), 0.0)
                                        newmeas.ldl = newmeas.nom + _cdbl(If(objP.lsl_z > 0, fields(objP.lsl_z), ""), 0.0)
                                        newmeas.Index = permeasind
                                        sortedMeaslist.Add(newmeas)
                                    End If
                                    ' D, GAP and FLUSH columns all appear with MeasDir "D".
                                    If objP.act_d >= headerlimit Then
                                        permeasind += 1
                                        newmeas = New meas_with_index
                                        newmeas.MeasName = objP.featname
                                        newmeas.MeasDir = "D"
                                        newmeas.actl = _cdbl(fields(objP.act_d), dblNULLVALUE)
                                        newmeas.nom = _cdbl(If(objP.nom_d > 0, fields(objP.nom_d), ""), 0.0)
                                        newmeas.udl = newmeas.nom + _cdbl(If(objP.usl_d > 0, fields(objP.usl_d), ""), 0.0)
                                        newmeas.ldl = newmeas.nom + _cdbl(If(objP.lsl_d > 0, fields(objP.lsl_d), ""), 0.0)
                                        newmeas.Index = permeasind
                                        sortedMeaslist.Add(newmeas)
                                    End If
                                    If objP.act_dia >= headerlimit Then
                                        permeasind += 1
                                        newmeas = New meas_with_index
                                        newmeas.MeasName = objP.featname
                                        newmeas.MeasDir = "DIA"
                                        newmeas.actl = _cdbl(fields(objP.act_dia), dblNULLVALUE)
                                        newmeas.nom = _cdbl(If(objP.nom_dia > 0, fields(objP.nom_dia), ""), 0.0)
                                        newmeas.udl = newmeas.nom + _cdbl(If(objP.usl_dia > 0, fields(objP.usl_dia), ""), 0.0)
                                        newmeas.ldl = newmeas.nom + _cdbl(If(objP.lsl_dia > 0, fields(objP.lsl_dia), ""), 0.0)
                                        newmeas.Index = permeasind
                                        sortedMeaslist.Add(newmeas)
                                    End If
                                Next
                            Catch ex As Exception
                                ' An error while reading this row's measurement cells, such as
                                ' a row shorter than the header, goes on to the outer handler,
                                ' which marks this sample -9 and stops reading.
                                Throw
                            End Try

                            Dim tempx As Double = 0.0F
                            Dim tempy As Double = 0.0F
                            Dim tempz As Double = 0.0F
                            Dim tempmeasname As String = ""
                            Dim prevmeasname As String = ""

                            ' Sort by name so each feature's entries are adjacent, collect that
                            ' feature's X, Y and Z nominals, and copy them onto every entry of the
                            ' feature as xnom, ynom and znom. Example: F1 with X nom 10, Y nom 20
                            ' and D nom 1 gives all three entries xnom 10, ynom 20 and znom 0.
                            sortedMeaslist.Sort(New Comparison(Of meas_with_index)(Function(x, y) x.MeasName.CompareTo(y.MeasName)))
                            For Each tempmeasobj In sortedMeaslist
                                tempmeasname = tempmeasobj.MeasName
                                If prevmeasname = "" Then prevmeasname = tempmeasname
                                ' A name change closes the previous group. Its entries are found
                                ' by scanning the sorted list, and the scan stops at the first
                                ' different name after a match. The collected values are then
                                ' reset, so an axis a feature lacks stays 0.
                                If tempmeasname <> prevmeasname Then
                                    Dim foundout As Integer = -1
                                    For Each tempresetobj In sortedMeaslist
                                        If tempresetobj.MeasName = prevmeasname Then
                                            foundout = 1
                                            tempresetobj.xnom = tempx
                                            tempresetobj.ynom = tempy
                                            tempresetobj.znom = tempz
                                        End If

                                        If tempresetobj.MeasName <> prevmeasname And foundout = 1 Then
                                            Exit For
                                        End If
                                    Next
                                    tempx = 0.0F
                                    tempy = 0.0F
                                    tempz = 0.0F

                                    prevmeasname = tempmeasname
                                End If
                                ' Only X, Y and Z nominals are collected; D and DIA entries
                                ' receive their feature's values but contribute none.
                                Select Case tempmeasobj.MeasDir.ToUpper
                                    Case "X"
                                        tempx = tempmeasobj.nom
                                    Case "Y"
                                        tempy = tempmeasobj.nom
                                    Case "Z"
                                        tempz = tempmeasobj.nom
                                End Select
                            Next
                            ' The last group never sees a name change inside the loop, so it is
                            ' filled here.
                            For Each tempmeasobj In sortedMeaslist
                                If tempmeasobj.MeasName = tempmeasname Then
                                    tempmeasobj.xnom = tempx
                                    tempmeasobj.ynom = tempy
                                    tempmeasobj.znom = tempz
                                End If
                            Next
                            ' Index values are unique, so sorting on them restores exactly the
                            ' creation order from the header.
                            sortedMeaslist.Sort(New Comparison(Of meas_with_index)(Function(x, y) x.Index.CompareTo(y.Index)))

                            ' permeasind is one less than the entry count, so the resize keeps the
                            ' length. With no measurements it is -1 and the array is empty.
                            snglistvalid = sortedMeaslist.ToArray
                            ReDim Preserve snglistvalid(permeasind)

                            SampleArray(arraycounter).FileFormatValidity = "Valid"
                            SampleArray(arraycounter).FeaturesRead = snglistvalid.GetLength(0)


                            If usenominals = False Then

                                intValidFeatureCount = 0
                                intInSpecCount = 0
                                intProximityCount = 0

                                ' For each measurement, the first reference entry with the same
                                ' name and direction decides the result. An unmatched measurement
                                ' keeps all three flags at 0 and its actl unchanged.
                                For ix = 0 To UBound(snglistvalid)
                                    snglistvalid(ix).valid_featmatch = 0
                                    snglistvalid(ix).valid_proximity = 0
                                    snglistvalid(ix).valid_InSpec = 0

                                    For iy = 0 To UBound(_ValidMeasArray)
                                        If snglistvalid(ix).MeasName & "_" & snglistvalid(ix).MeasDir = _ValidMeasArray(iy).MeasName & "_" & _ValidMeasArray(iy).MeasDir Then
                                            snglistvalid(ix).valid_featmatch = 1
                                            intValidFeatureCount += 1
                                            ' The row's actual is added to the reference nominal
                                            ' before both checks, and the stored actl keeps that
                                            ' sum for export. Example: actual 0.4 against nominal
                                            ' 125.0 becomes 125.4. It is near, since 0.4 is under
                                            ' 30, and in spec if 125.4 lies within the reference
                                            ' ldl and udl.
                                            snglistvalid(ix).actl += _ValidMeasArray(iy).nom
                                            If Math.Abs(snglistvalid(ix).actl - _ValidMeasArray(iy).nom) < dblProximityLimit Then
                                                snglistvalid(ix).valid_proximity = 1
                                                intProximityCount += 1
                                            End If
                                            If snglistvalid(ix).actl <= _ValidMeasArray(iy).udl And _
                                                snglistvalid(ix).actl >= _ValidMeasArray(iy).ldl Then
                                                snglistvalid(ix).valid_InSpec = 1
                                                intInSpecCount += 1
                                            End If
                                            Exit For
                                        End If
                                    Next
                                Next

                                SampleArray(arraycounter).NumNominals = _ValidMeasArray.Length

                                ' Percentages are taken over features read, not over the reference
                                ' count. Example: 50 read and 45 matched gives 90, which passes
                                ' the 80 needed. With no features read, 0/0 gives NaN in Double
                                ' division; NaN is never below a threshold, so such a sample
                                ' passes all checks.
                                SampleArray(arraycounter).PercentFeatureMatch = (intValidFeatureCount / SampleArray(arraycounter).FeaturesRead) * 100
                                SampleArray(arraycounter).PercentInSpecMatch = (intInSpecCount / SampleArray(arraycounter).FeaturesRead) * 100
                                SampleArray(arraycounter).PercentProximityMatch = (intProximityCount / SampleArray(arraycounter).FeaturesRead) * 100
                                SampleArray(arraycounter).NumFeatureMatch = intValidFeatureCount
                                SampleArray(arraycounter).NumProximityMatch = intProximityCount
                                SampleArray(arraycounter).NumInSpecMatch = intInSpecCount

                                ruleid = _ValidationRule_ID
                                ' Only the first failing measure, in the order feature match,
                                ' proximity, spec limit, is considered, and whether it rejects
                                ' depends on the rule ID. Example: rule 2 with feature match 70
                                ' and proximity 50 is not rejected, because the feature-match
                                ' branch is taken and rule 2 does not act on it.
                                If SampleArray(arraycounter).PercentFeatureMatch < dblFeatureMatchRatio Then
                                    If ruleid = 1 Or ruleid = 3 Then
                                        temp_id = -2
                                        SampleArray(arraycounter).ReportSentMessage = " SampleID: [" & sampleid & "] - Failed MeasName Validation."
                                    End If

                                ElseIf SampleArray(arraycounter).PercentProximityMatch < dblProximityRatio Then
                                    If ruleid = 1 Or ruleid = 2 Or _
                                        ruleid = 3 Then
                                        temp_id = -3
                                        SampleArray(arraycounter).ReportSentMessage = " SampleID: [" & sampleid & "] - Failed Proximity Validation."
                                    End If

                                ElseIf SampleArray(arraycounter).PercentInSpecMatch < dblRule_ValidateSpecLimit AndAlso _
                                    (ruleid = 2 Or ruleid = 3) Then
                                    temp_id = -4
                                    SampleArray(arraycounter).ReportSentMessage = " SampleID: [" & sampleid & "] - Failed SpecLimit Validation."

                                End If
                            End If

                            SampleArray(arraycounter).TranslationEndDateTime = Now

                            ' S_SequenceNumber holds the column 1 sample ID, which ExportData also
                            ' receives.
                            SampleArray(arraycounter).S_DateTime = SampleTime
                            SampleArray(arraycounter).S_SequenceNumber = sampleid

                            SampleArray(arraycounter).S_LIST_AUX_HEADERS.Clear()
                            SampleArray(arraycounter).S_LIST_AUX_VALUES.Clear()

                            ' The stored values are rebuilt untrimmed over the same column range
                            ' as the auxiliary headers, so each value sits at its header's
                            ' position.
                            arValueList.Clear()

                            cnt = 0
                            For jj = ixseconds + 1 To MeasLabelStart - 1
                                cnt += 1
                                arValueList.Add(fields(jj))
                                If cnt >= 10 Then
                                    Exit For
                                End If
                            Next

                            ' Every sample shares the one arAuxHeaders list. Values get a new
                            ' ArrayList copy because arValueList is cleared and refilled for the
                            ' next row.
                            SampleArray(arraycounter).S_LIST_AUX_HEADERS = arAuxHeaders
                            SampleArray(arraycounter).S_LIST_AUX_VALUES = New ArrayList(arValueList)

                            ' Only samples not rejected by validation, with temp_id still 0, are
                            ' exported. In actual mode an ExportData result of 0 or less becomes
                            ' the sample's status and message; in nominal mode the status is 1
                            ' whatever the result. Nominal loads also write a .NOM file, and
                            ' actual loads under rule 2 or higher write a .ACTL file, both named
                            ' after the original file.
                            If temp_id > -2 Then
                                temp_id = ExportData(SampleArray, snglistvalid, SampleArray(arraycounter).S_SequenceNumber, SampleArray(arraycounter).S_DateTime, defHeader, LogFile, OriginalFileName, ConnString, boolseparatefiles)
                                If temp_id <= 0 And defHeader.IsNominal = 0 Then
                                    SampleArray(arraycounter).ReportSentMessage = " SampleID: [" & sampleid & "] -Data not inserted to database. Possible duplicate file."
                                    SampleArray(arraycounter).Status = temp_id
                                Else
                                    SampleArray(arraycounter).Status = 1
                                End If

                                If defHeader.IsNominal = 1 Then
                                    ExportData_DB2CSV(SampleArray, snglistvalid, SampleArray(arraycounter).S_SequenceNumber, SampleArray(arraycounter).S_DateTime, defHeader, LogFile, _strOrigFileName, _strOrigFileName & ".NOM")
                                End If
                                If defHeader.IsNominal = 0 And _ValidationRule_ID >= 2 Then
                                    ExportData_DB2CSV(SampleArray, snglistvalid, SampleArray(arraycounter).S_SequenceNumber, SampleArray(arraycounter).S_DateTime, defHeader, LogFile, _strOrigFileName, _strOrigFileName & ".ACTL")
                                End If

                                SampleArray(arraycounter).LoadEndDateTime = Now
                                ' FeaturesLoaded takes ExportData's result directly, including 0
                                ' or negative values.
                                SampleArray(arraycounter).FeaturesLoaded = temp_id
                                insertedrecords = temp_id
                            Else
                                ' Rejected samples keep -2, -3 or -4 as status and are not
                                ' exported.
                                SampleArray(arraycounter).Status = temp_id
                            End If


                            If temp_id > 0 Then
                                insertedrecords = temp_id
                            End If

                            ' A nominal load takes only the first data row; any later rows are
                            ' left unread.
                            If defHeader.IsNominal = 1 Then
                                Exit Do
                            ElseIf srInputFile.EndOfStream Then
                                Exit Do
                            End If
                        End If
                    Loop
                End If

                srInputFile.Close()
            End Using

        Catch ex As Exception
            ' An error before the first data row gets a sample of its own to carry it.
            If arraycounter < 0 Then
                ' A sample created here is not initialised through InitChild and carries only the
                ' times, status and message set below.
                arraycounter = 0
                ReDim Preserve SampleArray(arraycounter)
                SampleArray(arraycounter) = New Dcs_DataPullSession_ChildInfo
            End If
            SampleArray(arraycounter).TranslationEndDateTime = Now
            SampleArray(arraycounter).LoadEndDateTime = Now
            SampleArray(arraycounter).Status = -9
            SampleArray(arraycounter).ReportSentMessage = "File could not be read:" & FileName & "(err:" & ex.Message & ")"
            ' The message goes through AddStatusLog, so it is also in LoggingSB and appears in the
            ' log text that is written to the sample afterwards.
            AddStatusLog("SampleArray(currentSample).ReportSentMessage:" & SampleArray(arraycounter).ReportSentMessage, LogFile, dcs_Stdio.dcsLogLevel.minimal, dcs_Stdio.dcsLogLevel.minimal)
        End Try


        ' boolnomreported stays False in this method. The accumulated log therefore replaces the
        ' last sample's ReportSentMessage, including any validation or read-error message set
        ' above. A file with no data rows has no sample to take it.
        If boolnomreported Or arraycounter < 0 Then
        Else
            SampleArray(arraycounter).ReportSentMessage = LoggingSB.ToString
        End If
        ' insertedrecords is overwritten with the last temp_id, so earlier rows' results do not
        ' affect the return value.
        insertedrecords = temp_id
        DCSTRANS_PERCEPTRON_LANRERIA = insertedrecords



    End Function

    ''' <summary>
    ''' Sets num to str as converted by CDbl under the current culture, or to 0 when str is Nothing,
    ''' empty or not convertible.
    ''' </summary>
    Private Function text2DoubleOrNull(ByVal str As String, ByRef num As Double) As Boolean
        If String.IsNullOrEmpty(str) Then
            num = 0
        Else
            Try
                Dim val1 = CDbl(str)
                num = val1
            Catch ex As Exception
                num = 0
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns defval for a blank or non-numeric string, and otherwise the trimmed string parsed as
    ''' Double. Example: " 12.5 " gives 12.5, while "" and "n/a" give defval. If IsNumeric accepts a
    ''' string that Double.TryParse rejects under its default styles, the result is 0 rather than
    ''' defval, because TryParse sets its output to 0 on failure.
    ''' </summary>
    Private Function _cdbl(ByVal str As String, ByVal defval As Double) As Double
        Dim retval As Double = defval
        If Not IsNumeric(str) Then
            Return retval
        End If
        If str.Trim = "" Then
            Return retval
        End If
        Double.TryParse(str.Trim, retval)
        Return retval
    End Function

    ''' <summary>
    ''' Applies the nominal grouping that the row loop performs inline: sort measlistI by MeasName,
    ''' give every entry of a feature that feature's X, Y and Z nominals as xnom, ynom and znom,
    ''' then sort back on Index. The entries need unique Index values, because List.Sort is not
    ''' stable and would leave equal indexes in no fixed order.
    ''' </summary>
    Private Sub SortMeaslist(ByRef measlistI As List(Of meas_with_index))
        Dim tempx As Double = 0.0F
        Dim tempy As Double = 0.0F
        Dim tempz As Double = 0.0F
        Dim tempmeasname As String = ""
        Dim prevmeasname As String = ""

        measlistI.Sort(New Comparison(Of meas_with_index)(Function(x, y) x.MeasName.CompareTo(y.MeasName)))
        For Each tempmeasobj In measlistI
            tempmeasname = tempmeasobj.MeasName
            If prevmeasname = "" Then prevmeasname = tempmeasname
            ' After sorting, a name change means the previous feature's group is complete and can
            ' be written. The inner scan relies on that adjacency and stops once the group ends.
            If tempmeasname <> prevmeasname Then
                Dim foundout As Integer = -1
                For Each tempresetobj In measlistI
                    If tempresetobj.MeasName = prevmeasname Then
                        foundout = 1
                        tempresetobj.xnom = tempx
                        tempresetobj.ynom = tempy
                        tempresetobj.znom = tempz
                    End If

                    If tempresetobj.MeasName <> prevmeasname And foundout = 1 Then
                        Exit For
                    End If
                Next
                tempx = 0.0F
                tempy = 0.0F
                tempz = 0.0F

                prevmeasname = tempmeasname
            End If
            Select Case tempmeasobj.MeasDir.ToUpper
                Case "X"
                    tempx = tempmeasobj.nom
                Case "Y"
                    tempy = tempmeasobj.nom
                Case "Z"
                    tempz = tempmeasobj.nom
            End Select
        Next
        ' The final feature is not written by the loop above, so it is filled here from the values
        ' still held.
        For Each tempmeasobj In measlistI
            If tempmeasobj.MeasName = tempmeasname Then
                tempmeasobj.xnom = tempx
                tempmeasobj.ynom = tempy
                tempmeasobj.znom = tempz
            End If
        Next
        measlistI.Sort(New Comparison(Of meas_with_index)(Function(x, y) x.Index.CompareTo(y.Index)))
    End Sub


End Class
