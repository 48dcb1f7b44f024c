' The start: does the data-pull host's part for one file, with the plug-in from src/ and the
' stand-ins from stubs/. Usage: dotnet run --project example -- FILE [nominal | RULE]
Module Program

    ''' <summary>
    ''' Main hands the plug-in its parameters from the command line, runs Translate once and prints
    ''' each sample it returns. With no arguments it only prints the usage line.
    ''' </summary>
    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("usage: dotnet run --project example -- FILE [nominal | RULE]")
            Return
        End If
        ' The plug-in and ReadNominals share this database, so nominals stored by one nominal run
        ' become the reference list of later runs.
        Dim connString As String = "Data Source=dcs.db"
        Dim header As New Dcs_DataPullSessionInfo.HEADERTYPE
        Dim ruleid As Integer = 0
        ' The second argument "nominal", in any letter case, marks a nominal load with rule 0; any
        ' other second argument is read as the rule id, e.g. "2" gives IsNominal 0 and rule 2, and
        ' CInt throws on non-numeric text.
        If args.Length > 1 AndAlso args(1).ToLower = "nominal" Then
            header.IsNominal = 1
        ElseIf args.Length > 1 Then
            ruleid = CInt(args(1))
        End If

        Dim plugin As New dgPERCEPTRON_LANRERIA.dgPERCEPTRON_LANRERIA_Plugin
        ' The file path is passed as both the file to read and its original name, and the current
        ' Unix time in seconds becomes the session id.
        plugin.SetParameters(args(0), args(0), "dcs.log", connString, DateTimeOffset.Now.ToUnixTimeSeconds, header, ruleid, ReadNominals(connString))
        ' Translate fills this through ByRef and can leave it Nothing when no sample is made,
        ' which the loop below covers with an empty array.
        Dim SampleArray() As Dcs_DataPullSession_ChildInfo = Nothing
        Console.WriteLine("Translate returned " & plugin.Translate(SampleArray))

        For Each sample As Dcs_DataPullSession_ChildInfo In If(SampleArray, {})
            Console.WriteLine()
            Console.WriteLine("Sample " & sample.S_SequenceNumber & " at " & sample.S_DateTime.ToString("yyyy-MM-dd HH:mm:ss") & ", " & sample.LoadType & ", status " & sample.Status & ", features read " & sample.FeaturesRead)
            Console.WriteLine("  match %: name " & sample.PercentFeatureMatch & ", proximity " & sample.PercentProximityMatch & ", in spec " & sample.PercentInSpecMatch)
            For ix As Integer = 0 To sample.S_LIST_AUX_VALUES.Count - 1
                Console.Write(If(ix = 0, "  aux: ", ", ") & sample.S_LIST_AUX_HEADERS(ix) & "=" & sample.S_LIST_AUX_VALUES(ix))
            Next
            Console.WriteLine()
            Console.WriteLine("  message: " & sample.ReportSentMessage)
        Next
    End Sub

    ''' <summary>
    ''' The reference list: the nominals stored by earlier nominal loads, newest first. With none
    ''' stored, a one-entry list holding Nothing, which the plug-in reads as validation off.
    ''' </summary>
    Private Function ReadNominals(ByVal connString As String) As Dcs_DataPullSessionInfo.MEASTYPE()
        Dim nominals As New List(Of Dcs_DataPullSessionInfo.MEASTYPE)
        Using conn As New SqliteConnection(connString)
            conn.Open()
            Using cmd As SqliteCommand = conn.CreateCommand()
                ' Checking sqlite_master first keeps the SELECT from failing on a database where
                ' no load has created MEASDATA yet.
                cmd.CommandText = "SELECT COUNT(*) FROM sqlite_master WHERE name = @table"
                cmd.Parameters.AddWithValue("@table", "MEASDATA")
                If CLng(cmd.ExecuteScalar()) > 0 Then
                    ' Descending rowid puts the most recently inserted nominal rows first.
                    cmd.CommandText = "SELECT MeasName, MeasDir, Nominal, UpperLimit, LowerLimit FROM MEASDATA WHERE LoadType = @type ORDER BY rowid DESC"
                    cmd.Parameters.AddWithValue("@type", "Nominal")
                    Using reader As SqliteDataReader = cmd.ExecuteReader()
                        Do While reader.Read()
                            nominals.Add(New Dcs_DataPullSessionInfo.MEASTYPE With {.MeasName = reader.GetString(0), .MeasDir = reader.GetString(1), .nom = reader.GetDouble(2), .udl = reader.GetDouble(3), .ldl = reader.GetDouble(4)})
                        Loop
                    End Using
                End If
            End Using
        End Using
        If nominals.Count = 0 Then
            nominals.Add(Nothing)
        End If
        Return nominals.ToArray
    End Function

End Module
