' Stand-in for the data-pull host's framework (namespace dgBASE_TRANS): the translator plug-ins'
' base class, with only the members the plug-in uses. It stores samples in SQLite.
Namespace dgBASE_TRANS

    Public MustInherit Class dgBASE_TRANS_Plugin

        Protected FileName As String
        Protected LogFile As String
        Protected ConnString As String
        Protected _strOrigFileName As String
        Protected _HeaderRec As New Dcs_DataPullSessionInfo.HEADERTYPE
        Protected _Sessionid As Long
        Protected _ValidationRule_ID As Integer
        ''' <summary>
        ''' The reference list of nominals. Nothing until the host hands in the parameters.
        ''' </summary>
        Protected _ValidMeasArray() As Dcs_DataPullSessionInfo.MEASTYPE

        Protected ReadOnly Property OriginalFileName As String
            Get
                Return _strOrigFileName
            End Get
        End Property

        Protected ReadOnly Property defHeader As Dcs_DataPullSessionInfo.HEADERTYPE
            Get
                Return _HeaderRec
            End Get
        End Property

        ''' <summary>
        ''' The host's one call after it creates the plug-in: hands in the file to read, its
        ''' original name, the log, the database, the session, the header record, the validation
        ''' rule and the reference list.
        ''' </summary>
        Public Sub SetParameters(ByVal strFileName As String, ByVal strOrigFileName As String, ByVal strLogFile As String, ByVal strConnString As String, ByVal lngSessionid As Long, ByVal HeaderRec As Dcs_DataPullSessionInfo.HEADERTYPE, ByVal intValidationRule_ID As Integer, ByVal ValidMeasArray() As Dcs_DataPullSessionInfo.MEASTYPE)
            FileName = strFileName
            _strOrigFileName = strOrigFileName
            LogFile = strLogFile
            ConnString = strConnString
            _Sessionid = lngSessionid
            _HeaderRec = HeaderRec
            _ValidationRule_ID = intValidationRule_ID
            _ValidMeasArray = ValidMeasArray
        End Sub

        Public MustOverride Function Translate(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo) As Integer

        ''' <summary>
        ''' Stores the measurements of the last sample in SampleArray in the MEASDATA table of the
        ''' SQLite database that connString names, one row a measurement, and returns the number
        ''' of rows inserted. A measurement already stored for the same load type, sequence
        ''' number, sample time, name and direction is not stored again.
        ''' </summary>
        Protected Function ExportData(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo, ByVal meas() As Dcs_DataPullSessionInfo.MEASTYPE, ByVal sequenceNumber As String, ByVal sampleTime As Date, ByVal header As Dcs_DataPullSessionInfo.HEADERTYPE, ByVal logFile As String, ByVal originalFileName As String, ByVal connString As String, ByVal separateFiles As Boolean) As Integer
            Dim sample As Dcs_DataPullSession_ChildInfo = SampleArray(SampleArray.GetUpperBound(0))
            Dim inserted As Integer = 0

            Using conn As New SqliteConnection(connString)
                conn.Open()
                Using cmd As SqliteCommand = conn.CreateCommand()
                    cmd.CommandText = "CREATE TABLE IF NOT EXISTS MEASDATA (LoadType TEXT, SessionID INTEGER, FileName TEXT, SequenceNumber TEXT, SampleTime TEXT, " &
                        "MeasName TEXT, MeasDir TEXT, Actual REAL, Nominal REAL, UpperLimit REAL, LowerLimit REAL, XNom REAL, YNom REAL, ZNom REAL, " &
                        "UNIQUE (LoadType, SequenceNumber, SampleTime, MeasName, MeasDir))"
                    cmd.ExecuteNonQuery()
                End Using
                Using tran As SqliteTransaction = conn.BeginTransaction(), cmd As SqliteCommand = conn.CreateCommand()
                    cmd.Transaction = tran
                    cmd.CommandText = "INSERT OR IGNORE INTO MEASDATA VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13)"
                    For Each m As Dcs_DataPullSessionInfo.MEASTYPE In meas
                        Dim values() As Object = {sample.LoadType, sample.DPSessionParentID, originalFileName, sequenceNumber, sampleTime, m.MeasName, m.MeasDir, m.actl, m.nom, m.udl, m.ldl, m.xnom, m.ynom, m.znom}
                        cmd.Parameters.Clear()
                        For ix As Integer = 0 To values.Length - 1
                            cmd.Parameters.AddWithValue("@p" & ix, values(ix))
                        Next
                        inserted += cmd.ExecuteNonQuery()
                    Next
                    tran.Commit()
                End Using
            End Using
            Return inserted
        End Function

        ''' <summary>
        ''' Appends the sample's measurements to the CSV file outFileName, with a header line first
        ''' when the file is new.
        ''' </summary>
        Protected Sub ExportData_DB2CSV(ByRef SampleArray() As Dcs_DataPullSession_ChildInfo, ByVal meas() As Dcs_DataPullSessionInfo.MEASTYPE, ByVal sequenceNumber As String, ByVal sampleTime As Date, ByVal header As Dcs_DataPullSessionInfo.HEADERTYPE, ByVal logFile As String, ByVal originalFileName As String, ByVal outFileName As String)
            Dim sb As New StringBuilder
            If Not File.Exists(outFileName) Then
                sb.AppendLine("SequenceNumber,SampleTime,MeasName,MeasDir,Actual,Nominal,UpperLimit,LowerLimit")
            End If
            For Each m As Dcs_DataPullSessionInfo.MEASTYPE In meas
                sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1:yyyy-MM-dd HH:mm:ss},{2},{3},{4},{5},{6},{7}",
                    sequenceNumber, sampleTime, m.MeasName, m.MeasDir, m.actl, m.nom, m.udl, m.ldl))
            Next
            File.AppendAllText(outFileName, sb.ToString)
        End Sub

    End Class

End Namespace
