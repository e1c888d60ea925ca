' Wraps SQL Server stored-procedure calls for a weather-station system. Reads return sensor types,
' station sensors, logger modules, the last METAR and SYNOP reports, sampling and FRC aggregates,
' and station details. Writes store sensor values, samplings, FRC rows, sent flags and event log
' rows. Nearly every data method builds its own SqlConnection from the string held in
' m_Connection, so these methods need no particular call order; the shared m_CONN is used only by
' Connection_Open and Connection_Close. Readers fill a fresh DataSet and pass the named table back
' through a ByRef DataTable. Writers loop over the caller's DataTable, reuse one command and
' report failure through a numeric return code and WriteLogs.
Option Compare Text
Imports System.Data.SqlClient

Public Class clsDataBase
    Dim CA As New clsConfigAccess
    Private Const RegPath As String = "Software\Lordabex\AWS\Config"
    Private Const RegPath2 As String = "Software\Lordabex\AWS\Config\Log2DB"
    ''' <summary>
    ''' Set while WriteLogs has a log file in use; other calls into WriteLogs spin until it is
    ''' cleared again in that method's Finally block.
    ''' </summary>
    Dim busy_logfile As Boolean = False
    ''' <summary>
    ''' Separate from the per-call connections the data methods create; only Connection_Open and
    ''' Connection_Close touch it, and it gets its connection string from the constructors.
    ''' </summary>
    Private m_CONN As New SqlClient.SqlConnection

    ''' <summary>
    ''' Every constructor builds this first, and its ConnectionString is then copied into m_CONN and
    ''' into each method's private connection.
    ''' </summary>
    Private m_Connection As clsConnection


    Public Sub New(ByVal ConnectionString As String)
        m_Connection = New clsConnection(ConnectionString)
        m_CONN.ConnectionString = m_Connection.ConnectionString
    End Sub
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, ByVal USERID As String, Password As String, Optional ByVal TimeOut As Integer = 15)
        m_Connection = New clsConnection(ServerName, DataSource, USERID, Password, TimeOut)
        m_CONN.ConnectionString = m_Connection.ConnectionString
    End Sub
    Public Sub New(ByVal ServerName As String, ByVal DataSource As String, Optional ByVal TimeOut As Integer = 15)
        m_Connection = New clsConnection(ServerName, DataSource, TimeOut)
        m_CONN.ConnectionString = m_Connection.ConnectionString
    End Sub
    ''' <summary>
    ''' Closes m_CONN first if it is already open, so repeated calls reopen it instead of throwing
    ''' on Open of an open connection.
    ''' </summary>
    Public Sub Connection_Open()

        If m_CONN.State = ConnectionState.Open Then m_CONN.Close()
        m_CONN.Open()

    End Sub

    Public Sub Connection_Close()
        m_CONN.Close()
    End Sub



    ''' <summary>
    ''' Fills the table with whatever usp_tblSensorTypes_SelectAll returns. The adapter opens and
    ''' closes conn itself because conn is closed when Fill runs. If Fill fails, the exception is
    ''' discarded and tblSensors stays the empty table created above. ISLogedError and LogNumber do
    ''' not affect the result.
    ''' </summary>
    Public Sub GetSensorTypeList(ByRef tblSensors As DataTable, ByVal ISLogedError As Boolean, ByVal LogNumber As Long)
        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString

        ' Gives the caller an empty table rather than its previous one, even when the query fails.
        tblSensors = New DataTable

        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure

        sda.SelectCommand = cmd
        ds = New DataSet
        Try


            cmd.CommandText = "usp_tblSensorTypes_SelectAll"
            sda.Fill(ds, "usp_tblSensorTypes_SelectAll")
            tblSensors = ds.Tables("usp_tblSensorTypes_SelectAll")

        Catch ex As Exception

        Finally


        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 on success and 2 if the procedure call fails. Because no return type is declared,
    ''' the result comes back as Object. A failed Open is logged but execution continues; Fill then
    ''' tries to open the closed connection itself, and the Finally block closes it in every case.
    ''' </summary>
    Public Function GetSensors_Of_Station(ByRef tblSensors As DataTable, ByVal WMOCode As String, ByVal Ext As Boolean)

        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn
        Try
            conn.Open()
        Catch ex As Exception
            WriteLogs(" db" + ex.Message, "")
        End Try


        cmd.CommandType = CommandType.StoredProcedure

        sda.SelectCommand = cmd
        Try


            cmd.CommandText = "usp_GetSensorsOfStation_ByMainExt"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
            cmd.Parameters.AddWithValue("@Ext", Ext)

            ' ds is created in this method, so the named table normally does not exist yet; the
            ' empty Catch absorbs the error from calling Clear on it.
            Try
                ds.Tables("usp_GetSensorsOfStation_ByMainExt").Clear()
            Catch ex As Exception

            End Try

            sda.Fill(ds, "usp_GetSensorsOfStation_ByMainExt")
            tblSensors = ds.Tables("usp_GetSensorsOfStation_ByMainExt")

        Catch ex As Exception
            WriteLogs("tblSensors db" + ex.Message, "")

            Return 2
        Finally
            conn.Close()

        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Returns the logger modules for a station by name. It has no return code: if the call fails,
    ''' the exception is discarded and tblModules keeps whatever the caller passed in.
    ''' </summary>
    Public Sub GetLoggerModules_Of_Staion(ByRef tblModules As DataTable, ByVal StationName As String)
        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn

        cmd.CommandType = CommandType.StoredProcedure

        sda.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_GetLoggerModulesByStationName"
            cmd.Parameters.AddWithValue("@StationName", StationName)

            Try
                ds.Tables("usp_GetLoggerModulesByStationName").Clear()
            Catch ex As Exception

            End Try

            sda.Fill(ds, "usp_GetLoggerModulesByStationName")
            tblModules = ds.Tables("usp_GetLoggerModulesByStationName")


        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' The count comes from the filled table, so a station with no reports returns 0 and an empty
    ''' table, not -1.
    ''' </summary>
    Public Function Select_Last_24_METARS(ByRef tblMETARS As DataTable, ByVal WMOCode As String) As Long 'Return -1 means Exception ,0 means No Reccord
        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString

        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure
        sda.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_tblMETARs_Select_TOP_24"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)

            Try
                ds.Tables("usp_tblMETARs_Select_TOP_24").Clear()
            Catch ex As Exception

            End Try


            sda.Fill(ds, "usp_tblMETARs_Select_TOP_24")
            tblMETARS = ds.Tables("usp_tblMETARs_Select_TOP_24")
            Return tblMETARS.Rows.Count
        Catch ex As Exception
            WriteLogs("usp_tblMETARs_Select_TOP_24(2): " & ex.Message, "Error_Log")
            Return -1

        End Try

    End Function


    ''' <summary>
    ''' Mirrors Select_Last_24_METARS for SYNOP reports: same procedure pattern, same -1 / row-count
    ''' result, and failures are logged as Error_Log.
    ''' </summary>
    Public Function Select_Last_24_SYNOPS(ByRef tblSYNOPS As DataTable, ByVal WMOCode As String) As Long 'Return -1 means Exception ,0 means No Reccord
        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString

        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure

        sda.SelectCommand = cmd
        Try
            cmd.CommandText = "usp_tblSYNOPs_Select_TOP_24"
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)

            Try
                ds.Tables("usp_tblSYNOPs_Select_TOP_24").Clear()
            Catch ex As Exception

            End Try
            sda.Fill(ds, "usp_tblSYNOPs_Select_TOP_24")
            tblSYNOPS = ds.Tables("usp_tblSYNOPs_Select_TOP_24")
            Return tblSYNOPS.Rows.Count
        Catch ex As Exception
            WriteLogs("usp_tblSYNOPs_Select_TOP_24(2): " & ex.Message, "Error_Log")
            Return -1

        End Try
    End Function
    ''' <summary>
    ''' Runs one update per row over a single open connection, clearing the parameters before each
    ''' row so values from the previous row do not carry over. Rows are not wrapped in a
    ''' transaction: if row 3 fails, rows 0 to 2 stay updated, the error is logged and 1 is
    ''' returned.
    ''' </summary>
    Public Function Update_Value_Of_Sensors(ByVal tblSensors As DataTable) As Long 'Return 0 all is oK and 1 means Error

        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn

        cmd.CommandType = CommandType.StoredProcedure
        ' A CommandTimeout of 0 lets each update run without a time limit.
        cmd.CommandTimeout = 0

        conn.Open()
        Dim countu As Integer = tblSensors.Rows.Count - 1
        For i As Integer = 0 To countu
            With tblSensors.Rows(i)
                ' Option Compare Text makes this comparison case-insensitive, so "manual input" is
                ' skipped as well. A DBNull SensorTypeName would make the comparison throw outside
                ' the inner Try.
                If tblSensors.Rows(i)("SensorTypeName") <> "Manual Input" Then
                    Try

                        cmd.Parameters.Clear()

                        cmd.CommandText = "usp_UpdateValueOfSensorsByJoinSensorType_LoggerModuleID"
                        cmd.Parameters.AddWithValue("@JoinSensorType_LoggerModuleID", tblSensors.Rows(i)("JoinSensorType_LoggerModuleID"))

                        cmd.Parameters.AddWithValue("@SensorValue", tblSensors.Rows(i)("SensorValue"))
                        ' The month is taken from the row's own timestamp; for example, a
                        ' LastValueUpdatedDateTime in March sends @MonthNum = 3.
                        cmd.Parameters.AddWithValue("@MonthNum", CDate(tblSensors.Rows(i)("LastValueUpdatedDateTime")).Month)
                        cmd.Parameters.AddWithValue("@LastValueUpdatedDateTime", tblSensors.Rows(i)("LastValueUpdatedDateTime"))

                        cmd.ExecuteNonQuery()

                    Catch ex As Exception
                        WriteLogs("usp_UpdateValueOfSensorsByJoinSensorType_LoggerModuleID: " & ex.Message, "Error_Log")
                        conn.Close()
                        Return 1
                    End Try
                End If

            End With
        Next
        conn.Close()
        Return 0
    End Function

    ''' <summary>
    ''' Parses one log line, writes its values into tblSensors by position, then inserts one
    ''' sampling row per sensor. Returns 1 if an insert fails. If parsing fails, the error is logged
    ''' under "-2" and 0 is still returned.
    ''' </summary>
    Public Function InsertAWSLogsIntoSampling(tblSensors As DataTable, WMOCode As String, strLog As String, Correspondence As Byte()) As Long
        Dim strREcieveDateTime As String = ""
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn

        cmd.CommandType = CommandType.StoredProcedure


        conn.Open()
        Try
            ' Expects a fixed layout: characters 0-9 hold the date and characters 11-18 the time,
            ' each trimmed and joined with a space before CDate converts them. A line shorter than
            ' 19 characters makes Substring throw, which the outer Catch logs.
            Dim LogDateTime As Date = CDate(Trim(strLog.Substring(0, 10)) & " " & Trim(strLog.Substring(11, 8)))
            ' Everything from character 20 on is the comma-separated value list.
            strLog = strLog.Substring(20)


            Dim values() As String
            Try
                values = strLog.Split(",")
            Catch ex As Exception
                strREcieveDateTime = ex.Message
            End Try

            ' Values are matched to rows by position: the third field updates row 2. A non-numeric
            ' field, such as an empty one between two commas, leaves that row's previous
            ' SensorValue in place. Val turns "12.5" into 12.5.
            For i = 0 To values.Count - 1
                If IsNumeric(values(i)) Then
                    tblSensors.Rows(i)("LastValueUpdatedDateTime") = LogDateTime
                    tblSensors.Rows(i)("SensorValue") = Val(values(i))
                End If
            Next


            Dim countu As Integer = tblSensors.Rows.Count - 1
            ' Every row gets the log timestamp, including rows whose value was not updated above,
            ' so each insert carries the same @SampleDateTime.
            For i As Integer = 0 To countu

                With tblSensors.Rows(i)
                    tblSensors.Rows(i)("LastValueUpdatedDateTime") = LogDateTime
                    Try
                        ' Rows whose alias is "NA" (case-insensitive here) are skipped; they are
                        ' not inserted into samplings.
                        If tblSensors.Rows(i)("SensorAliasName") <> "NA" Then
                            cmd.Parameters.Clear()
                            cmd.CommandText = "usp_tblSamplings_Insert_For_Station"
                            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)

                            cmd.Parameters.AddWithValue("@Fk_JoinSensorType_LoggerModuleID", tblSensors.Rows(i)("JoinSensorType_LoggerModuleID"))

                            cmd.Parameters.AddWithValue("@Value", tblSensors.Rows(i)("SensorValue"))
                            cmd.Parameters.AddWithValue("@MonthNum", LogDateTime.Month)
                            cmd.Parameters.AddWithValue("@SampleDateTime", tblSensors.Rows(i)("LastValueUpdatedDateTime"))


                            cmd.ExecuteNonQuery()
                        End If


                    Catch ex As Exception
                        WriteLogs("usp_tblSamplings_Insert_For_Station()-1: " & ex.Message, "Error_Log")
                        conn.Close()
                        Return 1
                    End Try

                End With
            Next
        Catch ex As Exception

            WriteLogs("usp_tblSamplings_Insert_For_Station()-2: " & ex.Message, "Error_Log")

        End Try

        conn.Close()
        Return 0
    End Function


    ''' <summary>
    ''' Handles one value per call. item_Count picks the sensor row, and the line holds 25-character
    ''' date and time fields followed by the value. Returns 1 only when the insert itself fails;
    ''' blank values, non-numeric values and parse errors all lead to 0.
    ''' </summary>
    Public Function InsertLufftAWSLogsIntoSampling(tblSensors As DataTable, WMOCode As String, strLog As String, Correspondence As Byte(), item_Count As Long) As Long
        Dim strREcieveDateTime As String = ""
        Dim AWSValue As String = ""
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure
        conn.Open()
        Dim LogDateTime As Date
        Try
            ' Characters 0-24 and 25-49 are the date and time fields, each trimmed before CDate
            ' joins them; the value starts at character 50.
            LogDateTime = CDate(Trim(strLog.Substring(0, 25)) & " " & Trim(strLog.Substring(25, 25)))
            strLog = strLog.Substring(50)
            Try
                AWSValue = Trim(strLog)
            Catch ex As Exception
                strREcieveDateTime = ex.Message
                AWSValue = "*"
            End Try

            ' A blank value produces no insert and no log entry.
            If Trim(AWSValue) <> "" Then

                If IsNumeric(AWSValue) Then

                    ' item_Count is used directly as a row index, so it must be within 0 to
                    ' Rows.Count - 1; otherwise the exception falls to the outer Catch and is
                    ' logged under "-2".
                    With tblSensors.Rows(item_Count)
                        Try
                            If tblSensors.Rows(item_Count)("SensorAliasName") <> "NA" Then
                                cmd.Parameters.Clear()
                                cmd.CommandText = "usp_tblSamplings_Insert_For_Station"
                                cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
                                cmd.Parameters.AddWithValue("@Fk_JoinSensorType_LoggerModuleID", tblSensors.Rows(item_Count)("JoinSensorType_LoggerModuleID"))
                                ' Unlike InsertAWSLogsIntoSampling, the parsed value goes straight
                                ' into the parameter and tblSensors is not modified.
                                cmd.Parameters.AddWithValue("@Value", Val(AWSValue))
                                cmd.Parameters.AddWithValue("@MonthNum", LogDateTime.Month)
                                cmd.Parameters.AddWithValue("@SampleDateTime", LogDateTime)
                                cmd.ExecuteNonQuery()
                            End If
                        Catch ex As Exception
                            WriteLogs("usp_tblSamplings_Insert_For_Station()-1: " & ex.Message, "Error_Log")
                            conn.Close()
                            Return 1
                        End Try
                    End With
                Else
                    ' Reached only for a non-blank, non-numeric value. It is logged as Info
                    ' together with the row index, and the call still returns 0.
                    If Trim(AWSValue) <> "" Then
                        WriteLogs("There is an Non-reference Value in Log :" & item_Count.ToString & ":[" + AWSValue + "]:[" & strREcieveDateTime & "]", "Info")

                    End If
                End If

            End If
        Catch ex As Exception

            WriteLogs("usp_tblSamplings_Insert_For_Station()-2: " & ex.Message, "Error_Log")
        End Try
        conn.Close()
        Return 0
    End Function


    Public Function Insert_Value_of_Sensors_to_tblFRCs(ByVal tblSensors As DataTable, LastValueUpdatedDateTime As Date, ByVal WMOCode As String) As Long 'Return 0 all is oK and 1 means Error
        Dim strREcieveDateTime As String = ""
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure

        conn.Open()
        Dim countu As Integer = tblSensors.Rows.Count - 1
        For i As Integer = 0 To countu
            With tblSensors.Rows(i)
                Try
                    If tblSensors.Rows(i)("SensorAliasName") <> "NA" Then
                        cmd.Parameters.Clear()
                        cmd.CommandText = "usp_tblFRCs_Insert_For_Station"
                        cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
                        cmd.Parameters.AddWithValue("@Fk_JoinSensorType_LoggerModuleID", tblSensors.Rows(i)("JoinSensorType_LoggerModuleID"))
                        cmd.Parameters.AddWithValue("@Value", tblSensors.Rows(i)("SensorValue"))
                        cmd.Parameters.AddWithValue("@MonthNum", LastValueUpdatedDateTime.Month)
                        cmd.Parameters.AddWithValue("@FRCDateTime", LastValueUpdatedDateTime)
                        cmd.ExecuteNonQuery()
                    End If


                Catch ex As Exception
                    WriteLogs("usp_tblFRCs_Insert_For_Station:" & WMOCode & ex.Message, "Error_Log")
                    WriteLogs("WMOCode:" & WMOCode & "JoinSensorType_LoggerModuleID:" & tblSensors.Rows(i)("JoinSensorType_LoggerModuleID"), "Error_Log")
                    conn.Close()
                    Return 1
                End Try

            End With
        Next
        conn.Close()
        Return 0
    End Function

    ''' <summary>
    ''' Runs usp_ClearLoggerModulesByStationName for one station. A failure in the procedure returns
    ''' 1 without writing a log entry. A failure in Open is thrown to the caller, because Open is
    ''' outside the Try.
    ''' </summary>
    Public Function ClearAllModulesByStation(ByVal StationName As String) As Long ' Return 0 All is oK and 1 means Error

        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn

        cmd.CommandType = CommandType.StoredProcedure
        conn.Open()

        Try
            cmd.Parameters.AddWithValue("@StationName", StationName)
            cmd.CommandText = "usp_ClearLoggerModulesByStationName"
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            conn.Close()
            Return 1
        End Try
        conn.Close()
        Return 0

    End Function

    Public Function GetSampling_For_Synch(ByRef tblSensors As DataTable, ByVal WMOCode As String, ByVal LastReadOut_SampleID As Decimal)

        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString

        cmd.Connection = conn

        cmd.CommandType = CommandType.StoredProcedure

        sda.SelectCommand = cmd
        Try


            cmd.CommandText = "usp_tblSamplings_Synch_With_DCS"
            cmd.Parameters.AddWithValue("@SampleID", LastReadOut_SampleID)
            cmd.Parameters.AddWithValue("@WMOCode", WMOCode)


            Try
                ds.Tables("usp_tblSamplings_Synch_With_DCS").Clear()
            Catch ex As Exception

            End Try


            sda.Fill(ds, "usp_tblSamplings_Synch_With_DCS")
            tblSensors = ds.Tables("usp_tblSamplings_Synch_With_DCS")


        Catch ex As Exception
            WriteLogs("GetSampling_For_Synch_2: " & ex.Message, "Error_Log")

            Return 2
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Marks each SYNOP in the table as sent, one procedure call per SYNOPID on a single
    ''' connection. The first failure closes the connection and returns 1 without logging; rows
    ''' already processed stay marked.
    ''' </summary>
    Public Function SYNOPs_Update_Sent(ByVal tblSYNOPs As DataTable) As Long 'Return 0 all is oK and 1 means Error
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn

        cmd.CommandType = CommandType.StoredProcedure

        conn.Open()
        Dim countu As Integer = tblSYNOPs.Rows.Count - 1

        For i As Integer = 0 To countu

            With tblSYNOPs.Rows(i)
                Try

                    cmd.CommandText = "usp_tblSYNOPs_Sent_Update"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@SYNOPID", tblSYNOPs.Rows(i)("SYNOPID"))
                    cmd.ExecuteNonQuery()


                Catch ex As Exception
                    conn.Close()
                    Return 1
                End Try
            End With
        Next
        conn.Close()
        Return 0
    End Function


    ''' <summary>
    ''' Same per-row pattern as SYNOPs_Update_Sent, keyed on METARID, stopping with 1 at the first
    ''' failing row.
    ''' </summary>
    Public Function METARs_Update_Sent(ByVal tblMETARs As DataTable) As Long 'Return 0 all is oK and 1 means Error
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn

        cmd.CommandType = CommandType.StoredProcedure

        conn.Open()
        Dim countu As Integer = tblMETARs.Rows.Count - 1

        For i As Integer = 0 To countu

            With tblMETARs.Rows(i)
                Try

                    cmd.CommandText = "usp_tblMETARs_Sent_Update"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@METARID", tblMETARs.Rows(i)("METARID"))
                    cmd.ExecuteNonQuery()

                Catch ex As Exception
                    Return 1
                End Try
            End With
        Next
        conn.Close()
        Return 0
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, which is stored in strFormula
    ''' through ByRef. If the procedure returns no rows, strFormula is set to Nothing and 0 is still
    ''' returned. A failure is logged with the JoinID and 1 is returned.
    ''' </summary>
    Function GetFormulaByJoinID(ByVal JoinID As Long, ByRef strFormula As String) As Long
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection

        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure

        conn.Open()

        Try

            cmd.CommandText = "usp_getFormulaByJoinID"
            cmd.Parameters.AddWithValue("@JoinID", JoinID)
            strFormula = cmd.ExecuteScalar()


        Catch ex As Exception
            WriteLogs("GetFormulaByJoinID:JoinID:" & JoinID & ": " & ex.Message, "Error_Log")
            Return 1
        End Try
        conn.Close()
        Return 0

    End Function
    ''' <summary>
    ''' The aggregate rows come back only through ByRef tblStation, and Fill opens and closes conn
    ''' itself. Min and func are passed to the procedure as given, as strings. On failure the
    ''' exception is discarded and tblStation keeps its previous value.
    ''' </summary>
    Public Function GettblSamplings_Select_byFuncANDAliasNameANDMin(ByRef tblStation As DataTable, ByVal wmocode As String, ByVal aliasname As String, ByVal min As String, ByVal func As String) As Double
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_tblSamplings_Select_byFuncANDAliasNameANDMin"
        sda.SelectCommand = cmd

        cmd.Parameters.AddWithValue("@Aliasname", aliasname)
        cmd.Parameters.AddWithValue("@wmocode", wmocode)
        cmd.Parameters.AddWithValue("@Min", min)
        cmd.Parameters.AddWithValue("@func", func)

        Try
            Try
                ds.Tables("tblSamplings_Select_byFuncANDAliasNameANDMin").Clear()
            Catch ex As Exception

            End Try
            sda.Fill(ds, "tblSamplings_Select_byFuncANDAliasNameANDMin")
            tblStation = ds.Tables("tblSamplings_Select_byFuncANDAliasNameANDMin")
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Same pattern with only the alias and WMO code as parameters. The DataSet table name is just
    ''' a local key for Fill and the lookup after it, so it does not have to match the procedure
    ''' name.
    ''' </summary>
    Public Function GettblJoinSensorType_LoggerModule_SelectAll_bywmocodeANDAliasName(ByRef tblStation As DataTable, ByVal wmocode As String, ByVal aliasname As String) As Double
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_tblJoinSensorType_LoggerModule_SelectAll_bywmocodeANDAliasName"
        sda.SelectCommand = cmd

        cmd.Parameters.AddWithValue("@Aliasname", aliasname)
        cmd.Parameters.AddWithValue("@wmocode", wmocode)

        Try
            Try
                ds.Tables("usp_GetStationInfoByStationWMOCode").Clear()
            Catch ex As Exception

            End Try
            sda.Fill(ds, "usp_GetStationInfoByStationWMOCode")
            tblStation = ds.Tables("usp_GetStationInfoByStationWMOCode")
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Reads through to m_Connection, so it reports the string every data method uses to build its
    ''' connection.
    ''' </summary>
    Public Property ConnectionString()
        Get
            Return m_Connection.ConnectionString
        End Get
        Set(value)
        End Set
    End Property

    Public ReadOnly Property ServerName()
        Get
            Return m_Connection.ServerName
        End Get
    End Property

    ''' <summary>
    ''' Appends one timestamped line to a daily text file, but only when the MainLoggingEnabled
    ''' setting under RegPath is True. The LOGTYPENAME argument does not affect where or how the
    ''' line is written.
    ''' </summary>
    Public Sub WriteLogs(log As String, LOGTYPENAME As String)
        Dim str As String = ""
        If CA.GetConfigItem(RegPath, "MainLoggingEnabled") = True Then
            ' Serializes callers on the same thread. DoEvents keeps processing UI messages while
            ' waiting, and a message handler that logs can enter here and wait in turn.
            ' busy_logfile is reset in Finally, so an exception while writing does not leave it
            ' stuck True.
            While busy_logfile = True
                System.Windows.Forms.Application.DoEvents()
            End While
            busy_logfile = True


            ' Each day gets its own folder named yyyyMMdd under LoggingPath, created on first use.
            ' LoggingPath is joined directly to it, so it needs its own trailing separator.
            str = Format(Now(), "yyyyMMdd")


            Try
                If Not System.IO.Directory.Exists(CA.GetConfigItem(RegPath, "LoggingPath") & str) Then
                    System.IO.Directory.CreateDirectory(CA.GetConfigItem(RegPath, "LoggingPath") & str)
                End If
                ' The file is opened in append mode (True) and closed after each line, so every
                ' call adds exactly one line and no handle stays open between calls.
                Dim writer As New System.IO.StreamWriter(CA.GetConfigItem(RegPath, "LoggingPath") & str & "\LordabexLoggerConfgurator_DB_" & Format(Now(), "yyyy_MM_dd") & ".txt", True)

                writer.WriteLine(Format(Now(), "yyyy/MM/dd HH:mm:ss") & ":" & log)
                writer.Close()

            Catch ex As Exception
                ' If the main log cannot be written, the error goes to a separate _Log_Error_ file
                ' in the same folder. If that also fails, the second exception is discarded so
                ' logging never throws back to the caller.
                Try
                    Dim writer As New System.IO.StreamWriter(CA.GetConfigItem(RegPath, "LoggingPath") & str & "\LordabexLoggerConfgurator_DB_Log_Error_" & Format(Now(), "yyyy_MM_dd") & ".txt", True)

                    writer.WriteLine(Format(Now(), "yyyy/MM/dd HH:mm:ss") & ":" & "LordabexLoggerConfgurator_DB: " + ex.Message, "Error_Log")
                    writer.Close()

                Catch ex2 As Exception


                End Try
            Finally


                busy_logfile = False

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the sampling aggregate query, but against the FRC table by hour. Results
    ''' come back only through ByRef tblStation, and errors are discarded.
    ''' </summary>
    Public Function GettblFRCs_Select_byFuncANDAliasNameANDhour(ByRef tblStation As DataTable, ByVal wmocode As String, ByVal aliasname As String, ByVal hour As String, ByVal func As String) As Double
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_tblFRCs_Select_byFuncANDAliasNameANDHour"
        sda.SelectCommand = cmd

        cmd.Parameters.AddWithValue("@Aliasname", aliasname)
        cmd.Parameters.AddWithValue("@wmocode", wmocode)
        cmd.Parameters.AddWithValue("@hour", hour)
        cmd.Parameters.AddWithValue("@func", func)

        Try
            Try
                ds.Tables("usp_tblFRCs_Select_byFuncANDAliasNameANDHour").Clear()
            Catch ex As Exception

            End Try
            sda.Fill(ds, "usp_tblFRCs_Select_byFuncANDAliasNameANDHour")
            tblStation = ds.Tables("usp_tblFRCs_Select_byFuncANDAliasNameANDHour")
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' Hour-based variant of the sampling aggregate query; hour and func are passed as strings, and
    ''' the DataSet key is only a local lookup name.
    ''' </summary>
    Public Function GettblSamplings_Select_byFuncANDAliasNameANDhour(ByRef tblStation As DataTable, ByVal wmocode As String, ByVal aliasname As String, ByVal hour As String, ByVal func As String) As Double
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet
        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_tblSamplings_Select_byFuncANDAliasNameANDHour"
        sda.SelectCommand = cmd

        cmd.Parameters.AddWithValue("@Aliasname", aliasname)
        cmd.Parameters.AddWithValue("@wmocode", wmocode)
        cmd.Parameters.AddWithValue("@hour", hour)
        cmd.Parameters.AddWithValue("@func", func)

        Try
            Try
                ds.Tables("tblSamplings_Select_byFuncANDAliasNameANDHou").Clear()
            Catch ex As Exception

            End Try
            sda.Fill(ds, "tblSamplings_Select_byFuncANDAliasNameANDHou")
            tblStation = ds.Tables("tblSamplings_Select_byFuncANDAliasNameANDHou")
        Catch ex As Exception

        End Try


    End Function

    ''' <summary>
    ''' WMOCode is both the lookup key sent to the procedure and an output overwritten from the
    ''' result. The other ByRef arguments receive the first row's columns, including ICAOCode from
    ''' the column IKAOCode.
    ''' </summary>
    Public Sub GetStationInfo_Load(ByRef StationName As String, ByRef WMOCode As String, ByRef ICAOCode As String, ByRef Longitude As String,
                             ByRef Latitude As String, ByRef Height As String, ByRef StationTypeName As String)
        Dim cmd As New SqlClient.SqlCommand
        Dim conn As New SqlClient.SqlConnection
        Dim tblStation As DataTable
        Dim sda As New SqlClient.SqlDataAdapter
        Dim ds As New DataSet

        conn.ConnectionString = m_Connection.ConnectionString
        cmd.Connection = conn
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "usp_GetStationInfo_Load"
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@WMOCode", WMOCode)
        sda.SelectCommand = cmd

        Try
            Try
                ds.Tables("usp_GetStationInfo_Load").Clear()
            Catch ex As Exception

            End Try
            sda.Fill(ds, "usp_GetStationInfo_Load")
            tblStation = ds.Tables("usp_GetStationInfo_Load")

            ' With no matching station, Rows(0) throws. The error is logged under "-1", and any
            ' argument not yet assigned keeps the value the caller passed in.
            Try
                StationName = tblStation.Rows(0)("StationName")
                WMOCode = tblStation.Rows(0)("WMOCode")
                ICAOCode = tblStation.Rows(0)("IKAOCode")
                Longitude = tblStation.Rows(0)("GPSLongitude")
                Latitude = tblStation.Rows(0)("GPSLatitude")
                Height = tblStation.Rows(0)("GPSHeight")
                StationTypeName = tblStation.Rows(0)("StationTypeName")
            Catch ex As Exception
                WriteLogs("GetStationInfo_Load()-1: " & ex.Message, "Error_Log")
            Finally

            End Try

        Catch ex As Exception

            WriteLogs("GetStationInfo_Load()-2: " & ex.Message, "Error_Log")

        End Try

    End Sub
    ''' <summary>
    ''' Writes an event row only when the EVENTLOGMAINSERVICE setting under RegPath is True. Both
    ''' Try blocks discard every error, so a database or configuration failure never reaches the
    ''' caller. strDateTime is passed to the procedure as text, unconverted, and CommandTimeout 0
    ''' removes the time limit on the insert.
    ''' </summary>
    Public Sub usp_tblLogs_Insert(WMOcode As String, ComponentName As String, LogSubjectName As String, strDateTime As String, LogTypeName As String,
                                  Description As String)
        Try
            If CA.GetConfigItem(RegPath, "EVENTLOGMAINSERVICE") = True Then

                Try
                    Dim cmd As New SqlClient.SqlCommand
                    Dim conn As New SqlClient.SqlConnection
                    conn.ConnectionString = m_Connection.ConnectionString
                    cmd.Connection = conn
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 0
                    conn.Open()

                    cmd.CommandText = "usp_tblLogs_Insert"
                    cmd.Parameters.AddWithValue("@WMOCode", WMOcode)
                    cmd.Parameters.AddWithValue("@DateTime", strDateTime)
                    cmd.Parameters.AddWithValue("@ComponentName", ComponentName)
                    cmd.Parameters.AddWithValue("@LogSubjectName", LogSubjectName)
                    cmd.Parameters.AddWithValue("@LogTypeName", LogTypeName)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.ExecuteNonQuery()
                    conn.Close()

                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
