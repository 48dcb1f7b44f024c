''' <summary>
''' Runs the plug-in as the host joins it: parameters handed in through the base class, samples
''' stored in a SQLite database in a temporary folder, on input files each test writes itself.
''' </summary>
Public Class TranslateTests
    Implements IDisposable

    Private Const Header As String = "FIXTURE|GAUGE ID|DAY|MO|YR|HR|MIN|SEC|LINE|SHIFT|MODEL|COLOR|OPNO|PARTNO|SERNO|LOTNO|STATUS|"
    Private ReadOnly tempDir As String = Directory.CreateTempSubdirectory("perceptron").FullName
    Private ReadOnly logFile As String = Path.Combine(tempDir, "dcs.log")
    Private ReadOnly dbFile As String = Path.Combine(tempDir, "dcs.db")
    Private ReadOnly connString As String = "Data Source=" & dbFile

    Public Sub Dispose() Implements IDisposable.Dispose
        SqliteConnection.ClearAllPools()
        Directory.Delete(tempDir, True)
    End Sub

    ''' <summary>
    ''' A data row of sample id, minute and measurement cells, with aux values made from the id.
    ''' The fixture is a number, which a feature with no nominal column must not take as its nominal.
    ''' </summary>
    Private Shared Function Row(ByVal id As String, ByVal minute As String, ByVal cells As String) As String
        Return $"7|{id}|02|12|2026|09|{minute}|30|{id}a|{id}b|{id}c|{id}d|{id}e|{id}f|{id}g|{id}h|OK|{cells}"
    End Function

    ''' <summary>
    ''' Writes lines, columns split on "|", as a tab-separated input file and returns its path.
    ''' </summary>
    Private Function WriteFile(ByVal ParamArray lines() As String) As String
        Dim file As String = Path.Combine(tempDir, "run" & Directory.GetFiles(tempDir).Length & ".txt")
        IO.File.WriteAllLines(file, lines.Select(Function(line) line.Replace("|", vbTab)))
        Return file
    End Function

    Private Shared Function Reference(ByVal name As String, ByVal dir As String, ByVal nom As Double) As Dcs_DataPullSessionInfo.MEASTYPE
        Return New Dcs_DataPullSessionInfo.MEASTYPE With {.MeasName = name, .MeasDir = dir, .nom = nom, .udl = nom + 0.5, .ldl = nom - 0.5}
    End Function

    Private ReadOnly H1Reference() As Dcs_DataPullSessionInfo.MEASTYPE = {Reference("H1", "X", 100), Reference("H1", "Y", 200)}

    Private Function Translate(ByVal file As String, ByVal isNominal As Integer, ByVal ruleid As Integer, ByVal validMeas() As Dcs_DataPullSessionInfo.MEASTYPE, ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer
        Dim plugin As New dgPERCEPTRON_LANRERIA.dgPERCEPTRON_LANRERIA_Plugin
        plugin.SetParameters(file, file, logFile, connString, 7, New Dcs_DataPullSessionInfo.HEADERTYPE With {.IsNominal = isNominal}, ruleid, validMeas)
        Return plugin.Translate(SampleArray)
    End Function

    ''' <summary>
    ''' The stored rows as "load type sequence name direction actual nominal", in insert order.
    ''' </summary>
    Private Function Stored() As List(Of String)
        Dim rows As New List(Of String)
        Using conn As New SqliteConnection(connString)
            conn.Open()
            Using cmd As SqliteCommand = conn.CreateCommand()
                cmd.CommandText = "SELECT LoadType, SequenceNumber, MeasName, MeasDir, Actual, Nominal FROM MEASDATA ORDER BY rowid"
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    Do While reader.Read()
                        rows.Add(String.Join(" ", reader.GetString(0), reader.GetString(1), reader.GetString(2), reader.GetString(3), Math.Round(reader.GetDouble(4), 6), Math.Round(reader.GetDouble(5), 6)))
                    Loop
                End Using
            End Using
        End Using
        Return rows
    End Function

    <Fact>
    Public Sub ActualLoadStoresEachRowMadeAbsoluteAndLogsTheRun()
        ' A one-character title line is passed over, and so is the blank line at the end.
        Dim file As String = WriteFile("R|Perceptron", Header & "A H1 X|A H1 Y", Row("JSN1", "10", "0.1|-0.2"), Row("JSN2", "11", "0.3|0.4"), "")
        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing

        Assert.Equal(2, Translate(file, 0, 1, H1Reference, samples))

        Assert.Equal({"JSN1", "JSN2"}, samples.Select(Function(s) s.S_SequenceNumber))
        Assert.Equal({New Date(2026, 12, 2, 9, 10, 30), New Date(2026, 12, 2, 9, 11, 30)}, samples.Select(Function(s) s.S_DateTime))
        Assert.All(samples, Sub(s) Assert.Equal(1, s.Status))
        Assert.Equal(100.0, samples(0).PercentFeatureMatch)
        Assert.Equal({"Actual JSN1 H1 X 100.1 0", "Actual JSN1 H1 Y 199.8 0", "Actual JSN2 H1 X 100.3 0", "Actual JSN2 H1 Y 200.4 0"}, Stored())
        ' Each sample keeps its own row's aux values.
        Assert.Equal({"LINE", "SHIFT", "MODEL", "COLOR", "OPNO", "PARTNO", "SERNO", "LOTNO"}, samples(0).S_LIST_AUX_HEADERS.Cast(Of String))
        Assert.Equal("JSN1a", CStr(samples(0).S_LIST_AUX_VALUES(0)))
        Assert.Equal("JSN2h", CStr(samples(1).S_LIST_AUX_VALUES(7)))
        ' Rule 1 writes no .ACTL file.
        Assert.False(IO.File.Exists(file & ".ACTL"))
        ' The run's log goes to the log file and, whole, into the last sample's message.
        Assert.Contains("| DCSTRANS_PERCEPTRON_LANRERIA_4:v.2.0.0", IO.File.ReadAllText(logFile))
        Assert.Contains("DCSTRANS_PERCEPTRON_LANRERIA_4:v.2.0.0", samples(1).ReportSentMessage)
        Assert.Contains("arPERCEP_DATA_FEATURES.count:1", samples(1).ReportSentMessage)
    End Sub

    <Fact>
    Public Sub NominalLoadTakesOnlyTheFirstRowUnvalidatedAndWritesNom()
        Dim file As String = WriteFile(Header & "A H1 X|B H1 X|US H1 X|LS H1 X",
                                       Row("NOM1", "10", "100|100|0.5|-0.5"), Row("NOM2", "11", "101|101|0.5|-0.5"))
        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing

        ' A reference list that matches nothing would fail rule 1 on an actual load.
        Assert.Equal(1, Translate(file, 1, 1, {Reference("Z9", "X", 0)}, samples))

        Dim sample As Dcs_DataPullSession_ChildInfo = Assert.Single(samples)
        Assert.Equal("Nominal", sample.LoadType)
        Assert.Equal(1, sample.Status)
        Assert.Equal({"Nominal NOM1 H1 X 100 100"}, Stored())
        Assert.Equal({"SequenceNumber,SampleTime,MeasName,MeasDir,Actual,Nominal,UpperLimit,LowerLimit",
                      "NOM1,2026-12-02 09:10:30,H1,X,100,100,100.5,99.5"}, IO.File.ReadAllLines(file & ".NOM"))
    End Sub

    <Fact>
    Public Sub ValidationRulesFailOnNameMatchAndProximity()
        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing
        Dim other() As Dcs_DataPullSessionInfo.MEASTYPE = {Reference("Z9", "X", 0)}

        ' Low name match fails rule 1 and stores nothing.
        Dim file As String = WriteFile(Header & "A H1 X|A H1 Y", Row("JSN1", "10", "0.1|0.1"), Row("JSN2", "11", "0.1|0.1"))
        Assert.Equal(-2, Translate(file, 0, 1, other, samples))
        Assert.Equal({-2, -2}, samples.Select(Function(s) s.Status))
        Assert.Equal(" SampleID: [JSN1] - Failed MeasName Validation.", samples(0).ReportSentMessage)
        Assert.False(IO.File.Exists(dbFile))

        ' Low proximity, from an actual 30 off or from an empty cell, fails with -3.
        file = WriteFile(Header & "A H1 X|A H1 Y", Row("JSN1", "10", "30|0.1"), Row("JSN2", "11", "|0.1"), Row("JSN3", "12", "0.1|0.1"))
        samples = Nothing
        Assert.Equal(2, Translate(file, 0, 1, H1Reference, samples))
        Assert.Equal({-3, -3, 1}, samples.Select(Function(s) s.Status))
        Assert.Equal(" SampleID: [JSN1] - Failed Proximity Validation.", samples(0).ReportSentMessage)

        ' Rule 2 fails no sample on a low name match, and writes the .ACTL file.
        file = WriteFile(Header & "A H1 X", Row("JSN9", "10", "0.1"))
        samples = Nothing
        Assert.Equal(1, Translate(file, 0, 2, other, samples))
        Assert.Equal(2, IO.File.ReadAllLines(file & ".ACTL").Length)
    End Sub

    <Fact>
    Public Sub DuplicateLoadStoresNothingTheSecondTime()
        Dim file As String = WriteFile(Header & "A H1 X", Row("JSN1", "10", "0.1"), Row("JSN2", "11", "0.2"))
        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing
        Translate(file, 0, 1, H1Reference, samples)
        samples = Nothing

        Assert.Equal(0, Translate(file, 0, 1, H1Reference, samples))

        Assert.Equal({0, 0}, samples.Select(Function(s) s.Status))
        Assert.Contains("Possible duplicate file", samples(0).ReportSentMessage)
        Assert.Equal(2, Stored().Count)
    End Sub

    <Fact>
    Public Sub ErrorPaths()
        Dim samples() As Dcs_DataPullSession_ChildInfo = Nothing

        ' Translate before the host hands in the parameters.
        Assert.Equal(-95, New dgPERCEPTRON_LANRERIA.dgPERCEPTRON_LANRERIA_Plugin().Translate(samples))

        ' An impossible date stops reading with -9 on that row's sample.
        Dim file As String = WriteFile(Header & "A H1 X", Row("JSN1", "10", "0.1"), Row("JSN2", "61", "0.1"), Row("JSN3", "12", "0.1"))
        Translate(file, 0, 1, H1Reference, samples)
        Assert.Equal({1, -9}, samples.Select(Function(s) s.Status))
        Assert.Contains("File could not be read", samples(1).ReportSentMessage)

        ' So does a row shorter than the header, its sample left invalid.
        file = WriteFile(Header & "A H1 X|A H1 Y", Row("JSN4", "13", "0.1|0.1"), Row("JSN5", "14", "0.1"), Row("JSN6", "15", "0.1|0.1"))
        samples = Nothing
        Translate(file, 0, 1, H1Reference, samples)
        Assert.Equal({1, -9}, samples.Select(Function(s) s.Status))
        Assert.Equal("Invalid", samples(1).FileFormatValidity)

        ' A file that can't be opened gets one sample to carry the -9.
        samples = Nothing
        Translate(Path.Combine(tempDir, "missing.txt"), 0, 1, H1Reference, samples)
        Assert.Equal(-9, Assert.Single(samples).Status)

        ' A header and no data rows: no sample.
        samples = Nothing
        Assert.Equal(0, Translate(WriteFile(Header & "A H1 X"), 0, 1, H1Reference, samples))
        Assert.Null(samples)

        ' Fewer than 8 aux columns: no sample.
        file = WriteFile("FIXTURE|GAUGE ID|DAY|MO|YR|HR|MIN|SEC|LINE|SHIFT|MODEL|COLOR|OPNO|PARTNO|SERNO|STATUS|A H1 X", Row("JSN1", "10", "0.1"))
        samples = Nothing
        Assert.Equal(0, Translate(file, 0, 1, H1Reference, samples))
        Assert.Null(samples)
    End Sub

End Class
