' Reads the newest record from buoy logger files in a folder and writes each value and its
' timestamp into a sensor list supplied by the caller. Three readers handle three layouts: monthly
' Datawell history, wave and GPS files; fixed-width Oceanor text files; and a space-separated
' Aanderaa file whose channel count is checked against a configuration entry. Datawell and Oceanor
' timestamps come from the record and are shifted by the MIN-TUNE minutes setting read through
' CA.GetConfigItem. Aanderaa values are stamped with the current time. A value that cannot be read
' gets 99999 and a 1900/01/01 timestamp, and Option Compare Text makes the sensor-name comparisons
' and Like patterns case-insensitive.
Option Compare Text

Imports Microsoft.Win32
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Math
Imports System.IO

Partial Public Class clsLoggerInterfacemain

#Region "Datawell"
    ''' <summary>
    ''' Looks at every file in DatawellPath, but only reads files whose upper-cased full path
    ''' contains the current month in yyyy-MM form followed by ".HIS", ".HIW" or " GPS.TXT". Only
    ''' sensors named T_Sea, Wave_Direction, H_AV, T_AV, Longitude and Latitude are written; the
    ''' others keep their old values. Any error outside the per-file handlers is swallowed, and the
    ''' result is always Sensors.Count, not the number of sensors updated.
    ''' </summary>
    Public Function ReadParamValue(ByVal DatawellPath As String, ByRef Sensors As List(Of SEN)) As Long
        Dim SenList As List(Of SEN) = New List(Of SEN)
        Try

#Region "Reading Values"
            Dim FileList() As String
            Dim SR As StreamReader
            Dim LogFileLine As String
            Dim LogFileLineArr(), ArrOfTime() As String
            Dim LastUpdate As Date
            Dim MinTune As Long

            FileList = Directory.GetFiles(DatawellPath)

            For I As Long = 0 To FileList.Count - 1
                ' String.Contains is ordinal and is not affected by Option Compare Text, so the
                ' path is upper-cased to match the upper-case suffix.
                If FileList(I).ToUpper().Contains(Now.ToString("yyyy-MM") & ".HIS") Then
                    Try

                        SR = New IO.StreamReader(FileList(I))
                        LogFileLine = SR.ReadToEnd
                        SR.Close()
                        ' Splitting on CR LF leaves an empty final element when the file ends with
                        ' a line break, so Count - 2 is taken as the newest record; a file with a
                        ' single element makes the index -1 and falls into the Catch below.
                        LogFileLineArr = Split(LogFileLine, vbNewLine)

                        ' Comma-separated fields of the newest history record; field 17 feeds
                        ' T_Sea and field 2 feeds Wave_Direction.
                        ArrOfTime = Split(LogFileLineArr(LogFileLineArr.Count - 2), Chr(44))
                        Try
                            ' The first 19 characters have the form yyyy-MM-ddTHH:mm:ss; replacing
                            ' the T with a space gives a string that the next line converts
                            ' implicitly to a Date.
                            Dim DataTime As String = LogFileLineArr(LogFileLineArr.Count - 2).Substring(0, 19).Replace("T", " ")
                            LastUpdate = DataTime
                            Try
                                ' A missing or non-numeric MIN-TUNE entry throws here and the
                                ' offset falls back to 0.
                                MinTune = CType(CA.GetConfigItem("Software\Lordabex\AWS\Config", "MIN-TUNE"), Long)
                            Catch ex As Exception
                                MinTune = 0
                            End Try
                            ' A negative MIN-TUNE moves the time earlier; for example, a record at
                            ' 10:00 with MIN-TUNE 180 is stamped 13:00.
                            LastUpdate = LastUpdate.AddMinutes(MinTune)


                        Catch ex As Exception
                            ' When the timestamp cannot be parsed, values are still read below but
                            ' carry the 1900 sentinel time.
                            LastUpdate = "1900/01/01 00:00:00"
                        End Try

                        For K As Long = 0 To Sensors.Count - 1
                            If Sensors(K).Sensor_Name = "T_Sea" Then
                                Try
                                    ' Val returns 0 for text that is not numeric instead of
                                    ' throwing, so the 99999 branch runs only when the record has
                                    ' too few fields for the index.
                                    Sensors(K).Sensor_Value = Val(ArrOfTime(17))
                                    '17 for new Data well
                                    Sensors(K).Sensor_LastUpdate = LastUpdate
                                Catch ex As Exception
                                    Sensors(K).Sensor_Value = 99999
                                    Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                                End Try

                            ElseIf Sensors(K).Sensor_Name = "Wave_Direction" Then
                                Try
                                    Sensors(K).Sensor_Value = Val(ArrOfTime(2))
                                    '2 for new Data well : ArrOfTime(2)
                                    Sensors(K).Sensor_LastUpdate = LastUpdate
                                Catch ex As Exception
                                    Sensors(K).Sensor_Value = 99999
                                    Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                                End Try

                            End If
                        Next

                    Catch ex As Exception
                        ' When the file cannot be read or has no record line, both history sensors
                        ' are marked unreadable.
                        For K As Long = 0 To Sensors.Count - 1
                            If Sensors(K).Sensor_Name = "T_Sea" Or Sensors(K).Sensor_Name = "Wave_Direction" Then
                                Sensors(K).Sensor_Value = 99999
                                Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                            End If
                        Next
                    End Try
                    'Wave
                ElseIf FileList(I).ToUpper().Contains(Now.ToString("yyyy-MM") & ".HIW") Then
                    ' Same steps as the history branch, applied to the wave file; field 6 feeds
                    ' H_AV and field 7 feeds T_AV.
                    Try

                        SR = New IO.StreamReader(FileList(I))
                        LogFileLine = SR.ReadToEnd
                        SR.Close()
                        LogFileLineArr = Split(LogFileLine, vbNewLine)

                        ArrOfTime = Split(LogFileLineArr(LogFileLineArr.Count - 2), Chr(44))
                        Try
                            Dim DataTime As String = LogFileLineArr(LogFileLineArr.Count - 2).Substring(0, 19).Replace("T", " ")
                            LastUpdate = DataTime
                            Try
                                MinTune = CType(CA.GetConfigItem("Software\Lordabex\AWS\Config", "MIN-TUNE"), Long)
                            Catch ex As Exception
                                MinTune = 0
                            End Try
                            LastUpdate = LastUpdate.AddMinutes(MinTune)
                        Catch ex As Exception
                            LastUpdate = "1900/01/01 00:00:00"
                        End Try

                        For K As Long = 0 To Sensors.Count - 1
                            If Sensors(K).Sensor_Name = "H_AV" Then
                                Try
                                    Sensors(K).Sensor_Value = Val(ArrOfTime(6))
                                    '6 for new Data well : ArrOfTime(6)
                                    Sensors(K).Sensor_LastUpdate = LastUpdate
                                Catch ex As Exception
                                    Sensors(K).Sensor_Value = 99999
                                    Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                                End Try

                            ElseIf Sensors(K).Sensor_Name = "T_AV" Then
                                Try
                                    Sensors(K).Sensor_Value = Val(ArrOfTime(7))
                                    '7 for new Data well : ArrOfTime(7)
                                    Sensors(K).Sensor_LastUpdate = LastUpdate
                                Catch ex As Exception
                                    Sensors(K).Sensor_Value = 99999
                                    Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                                End Try

                            End If
                        Next

                    Catch ex As Exception
                        ' A failed wave file read marks only H_AV and T_AV, leaving the history
                        ' and GPS sensors as they were.
                        For K As Long = 0 To Sensors.Count - 1
                            If Sensors(K).Sensor_Name = "H_AV" Then
                                Sensors(K).Sensor_Value = 99999
                                Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                            ElseIf Sensors(K).Sensor_Name = "T_AV" Then
                                Sensors(K).Sensor_Value = 99999
                                Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                            End If
                        Next
                    End Try
                    'GPS
                ElseIf FileList(I).ToUpper().Contains(Now.ToString("yyyy-MM") & " GPS.TXT") Then
                    ' The GPS file is space-separated rather than comma-separated.
                    Try

                        SR = New IO.StreamReader(FileList(I))
                        LogFileLine = SR.ReadToEnd
                        SR.Close()
                        LogFileLineArr = Split(LogFileLine, vbNewLine)
                        Dim LastLine As String
                        LastLine = LogFileLineArr(LogFileLineArr.Count - 2)
                        ' A single pass turns each pair of spaces into one, so the split below
                        ' gives the expected field positions only when fields are separated by one
                        ' or two spaces.
                        LastLine = LastLine.Replace("  ", " ")
                        ArrOfTime = Split(LastLine, Chr(32))

                        Try
                            Dim DataTime As String = LastLine.Substring(0, 19).Replace("T", " ")
                            LastUpdate = DataTime
                            Try
                                MinTune = CType(CA.GetConfigItem("Software\Lordabex\AWS\Config", "MIN-TUNE"), Long)
                            Catch ex As Exception
                                MinTune = 0
                            End Try
                            LastUpdate = LastUpdate.AddMinutes(MinTune)
                        Catch ex As Exception
                            LastUpdate = "1900/01/01 00:00:00"
                        End Try

                        For K As Long = 0 To Sensors.Count - 1
                            If Sensors(K).Sensor_Name = "Longitude" Then
                                Try
                                    ' Field 3 is longitude and field 2 is latitude; DD2DMS turns
                                    ' decimal degrees into a DD.MMSS string and CSng reads it back
                                    ' as a number, so 12.5 becomes 12.3.
                                    Sensors(K).Sensor_Value = CSng(DD2DMS(Val(ArrOfTime(3))))
                                    '3 for new Data well : ArrOfTime(3)
                                    Sensors(K).Sensor_LastUpdate = LastUpdate
                                Catch ex As Exception
                                    Sensors(K).Sensor_Value = 99999
                                    Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                                End Try

                            ElseIf Sensors(K).Sensor_Name = "Latitude" Then
                                Try
                                    Sensors(K).Sensor_Value = CSng(DD2DMS(Val(ArrOfTime(2))))
                                    '2 for new Data well : ArrOfTime(2)
                                    Sensors(K).Sensor_LastUpdate = LastUpdate
                                Catch ex As Exception
                                    Sensors(K).Sensor_Value = 99999
                                    Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                                End Try

                            End If
                        Next

                    Catch ex As Exception
                        For K As Long = 0 To Sensors.Count - 1
                            If Sensors(K).Sensor_Name = "Longitude" Then
                                Sensors(K).Sensor_Value = 99999
                                Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                            ElseIf Sensors(K).Sensor_Name = "Latitude" Then
                                Sensors(K).Sensor_Value = 99999
                                Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                            End If
                        Next
                    End Try
                End If
            Next
#End Region

        Catch ex As Exception

        End Try
        Return Sensors.Count
    End Function
#End Region

#Region "Oceanor"
    ''' <summary>
    ''' Reads every file whose name matches OCEANOR- followed by 12 characters and .TXT. Files are
    ''' processed in listing order, and each one overwrites the same sensors, so the last matching
    ''' file wins. The last two sensors are reserved for LAT and LONG from configuration. The
    ''' function returns KK, or -1 if the folder listing or loop throws.
    ''' </summary>
    Public Function OCEANOR_ReadParamValue(ByVal OceanorPath As String, ByRef Sensors As List(Of SEN)) As Long
        Dim SenList As List(Of SEN) = New List(Of SEN)
        Dim KK As Long
        Try

#Region "Reading Values"
            Dim FileList() As String
            Dim SR As StreamReader
            Dim LogFileLine As String
            Dim LogFileLineArr() As String
            Dim LastUpdate As Date
            Dim MinTune As Long

            FileList = Directory.GetFiles(OceanorPath)

            For I As Long = 0 To FileList.Count - 1
                If FileList(I).ToUpper() Like "*OCEANOR-????????????.TXT" Then
                    Try

                        SR = New IO.StreamReader(FileList(I))
                        LogFileLine = SR.ReadToEnd
                        SR.Close()

                        ' Unlike the Datawell reader, the last element itself is used. A trailing
                        ' line break therefore leaves an empty line: its timestamp falls back to
                        ' 1900, and the Substring(20) below throws into the Catch that marks the
                        ' sensors unreadable.
                        LogFileLineArr = Split(LogFileLine, vbNewLine)
                        'Last Line 
                        LogFileLine = LogFileLineArr(LogFileLineArr.Count - 1)
                        Try
                            ' The first 20 characters hold the timestamp, padded with spaces, and
                            ' the sensor columns start right after them.
                            Dim DataTime As String = Trim(LogFileLine.Substring(0, 20))
                            LastUpdate = DataTime
                            Try
                                MinTune = CType(CA.GetConfigItem("Software\Lordabex\AWS\Config", "MIN-TUNE"), Long)
                            Catch ex As Exception
                                MinTune = 0
                            End Try
                            LastUpdate = LastUpdate.AddMinutes(MinTune)
                        Catch ex As Exception
                            LastUpdate = "1900/01/01 00:00:00"
                        End Try
                        'Reading the sensor Values
                        LogFileLine = LogFileLine.Substring(20)
                        KK = 0
                        ' Fills every sensor except the last two, each from a 12-character column.
                        ' For K = 2 the column is characters 24 to 35 of the remainder, which are
                        ' characters 44 to 55 of the original line.
                        For K As Long = 0 To Sensors.Count - 3
                            Try
                                ' A line too short for this column throws only for this sensor; KK
                                ' is still incremented, so KK counts the columns tried, not the
                                ' successful reads.
                                Sensors(K).Sensor_Value = Trim(LogFileLine.Substring(K * 12, 12))
                                Sensors(K).Sensor_LastUpdate = LastUpdate
                            Catch ex As Exception
                                Sensors(K).Sensor_Value = 99999
                                Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                            End Try
                            KK += 1
                        Next

                        ' KK is positive only when the list has at least three sensors. With ten
                        ' sensors, KK is 8 after the loop and 10 after LAT and LONG, and both of
                        ' those take the first sensor's timestamp.
                        If KK > 0 Then
                            Sensors(Sensors.Count - 2).Sensor_Value = Val(CA.GetConfigItem("Software\Lordabex\AWS\Config", "LAT"))
                            Sensors(Sensors.Count - 2).Sensor_LastUpdate = Sensors(0).Sensor_LastUpdate
                            KK += 1
                            Sensors(Sensors.Count - 1).Sensor_Value = Val(CA.GetConfigItem("Software\Lordabex\AWS\Config", "LONG"))
                            Sensors(Sensors.Count - 1).Sensor_LastUpdate = Sensors(0).Sensor_LastUpdate
                            KK += 1
                        End If

                    Catch ex As Exception

                        ' A failed file marks all sensors but the two position slots, which keep
                        ' their previous values.
                        For K As Long = 0 To Sensors.Count - 3
                            Sensors(K).Sensor_Value = 99999
                            Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                        Next
                    End Try
                End If
            Next
#End Region

        Catch ex As Exception
            Return -1
        End Try

        Return KK
    End Function
#End Region

#Region "Aanderaa"
    ''' <summary>
    ''' Reads the first file named exactly DATA.AEL in any letter case; the leading backslash in the
    ''' pattern keeps longer names such as XDATA.AEL out. Only the first line is parsed, and the
    ''' loop stops after that file. Values are stamped with the time the reader starts, not a time
    ''' taken from the file. The function returns -2 when the channel count does not match the
    ''' configured guide, and otherwise Sensors.Count, even when an error is swallowed.
    ''' </summary>
    Public Function AANDERAA_ReadParamValue(ByVal AANDERAAPath As String, ByRef Sensors As List(Of SEN)) As Long
        Dim SenList As List(Of SEN) = New List(Of SEN)
        Dim KK As Long
#Region "Reading Values"

        Dim FileList() As String
        Dim SR As StreamReader
        Dim LogFileLine As String = ""
        Dim LogFileLineArr(), SplitBySpaceArr() As String
        Dim LastUpdate As Date = Now
        Dim LastLine, AannderaaChannels() As String

        Try
            FileList = Directory.GetFiles(AANDERAAPath)

            For I As Integer = 0 To FileList.Count - 1
                If FileList(I).ToUpper() Like "*\DATA.AEL" Then
                    Try

                        SR = New IO.StreamReader(FileList(I))
                        LogFileLine = SR.ReadToEnd
                        SR.Close()

                        LogFileLineArr = Split(LogFileLine, vbNewLine)

                        If LogFileLineArr.Count > 0 Then
                            SplitBySpaceArr = Split(LogFileLineArr(0), " ")
                            LastLine = ""
                            SplitBySpaceArr = Split(LogFileLineArr(0), " ")
                            ' Rebuilds the line with single spaces and one trailing space. For
                            ' example, "date time  1.5   2.0" becomes "date time 1.5 2.0 ", which
                            ' splits into five elements with an empty last one.
                            For C As Integer = 0 To SplitBySpaceArr.Count - 1
                                If Trim(SplitBySpaceArr(C)) <> "" Then
                                    LastLine = LastLine + Trim(SplitBySpaceArr(C)) + " "
                                End If
                            Next
                            SplitBySpaceArr = Split(LastLine, " ")
                            AannderaaChannels = Split(CA.GetConfigItem("Software\Lordabex\AWS\Config", "AANDERAA-CHANNELS-GUIDE"), ";")
                            KK = 0
                            'the first element is the Date, and the 2nd one is the UTC Time. Starting from 2nd to End - 1 of the ARRAY the Channels Separated by Space
                            If (SplitBySpaceArr.Count - 3) = AannderaaChannels.Count Then
                                For K As Integer = 2 To SplitBySpaceArr.Count - 2
                                    Try
                                        ' Channel element K goes to sensor K - 2, so in the
                                        ' example elements 2 and 3 fill Sensors(0) and Sensors(1)
                                        ' in guide order.
                                        Sensors(K - 2).Sensor_Value = Val(Trim(SplitBySpaceArr(K)))
                                        Sensors(K - 2).Sensor_LastUpdate = LastUpdate
                                    Catch ex As Exception
                                        Sensors(K - 2).Sensor_Value = 99999
                                        Sensors(K - 2).Sensor_LastUpdate = "1900/01/01 00:00:00"
                                    End Try
                                    KK += 1
                                Next
                            Else
                                ' Returning here leaves every sensor with its previous value and
                                ' skips the LAT and LONG step.
                                Return -2
                            End If
                        End If
                        'break the for loop meaning that the Aanderaa file has been treated.
                        Exit For
                    Catch ex As Exception
                        ' A read error marks every sensor, including the two position slots; those
                        ' slots are filled again below only if some channels were counted before
                        ' the error.
                        For K As Long = 0 To Sensors.Count - 1
                            Sensors(K).Sensor_Value = 99999
                            Sensors(K).Sensor_LastUpdate = "1900/01/01 00:00:00"
                        Next
                    End Try
                End If
            Next

            ' The position values go into the last two slots. When the list holds exactly two more
            ' sensors than the guide, these slots follow the channels; a shorter list has its last
            ' channel values replaced.
            If KK > 0 Then
                Sensors(Sensors.Count - 2).Sensor_Value = Val(CA.GetConfigItem("Software\Lordabex\AWS\Config", "LAT"))
                Sensors(Sensors.Count - 2).Sensor_LastUpdate = Sensors(0).Sensor_LastUpdate
                KK += 1
                Sensors(Sensors.Count - 1).Sensor_Value = Val(CA.GetConfigItem("Software\Lordabex\AWS\Config", "LONG"))
                Sensors(Sensors.Count - 1).Sensor_LastUpdate = Sensors(0).Sensor_LastUpdate
                KK += 1
            End If
            Return Sensors.Count
        Catch ex As Exception

        End Try
#End Region
        Return Sensors.Count
    End Function
#End Region

#Region "Datawell Buoy"
    ''' <summary>
    ''' Converts signed decimal degrees to a DD.MMSS string, with seconds rounded to the nearest
    ''' whole second. For example, 12.5 gives "12.3000". For -33.925, the degrees are -33, the
    ''' fraction 0.925 gives 55.5 minutes, 55 whole minutes and 30 seconds, so the result is
    ''' "-33.5530". The input is a Single, so a value from Val is narrowed to single precision
    ''' first.
    ''' </summary>
    Public Function DD2DMS(ByVal DD As Single) As String

        Dim dd1 As Double
        dd1 = DD
        Dim natural, mnt, sec As Integer
        Dim decimals, minute, seconde, fminutes, dd2 As Single
        Dim result As String
        ' Fix and Abs keep a southern or western (negative) position's degrees, minutes and
        ' seconds the same as its northern or eastern twin's, with the sign on the degrees.
        natural = Fix(dd1)
        decimals = Math.Abs(dd1 - natural)

        fminutes = decimals * 60
        mnt = Int(fminutes)
        minute = fminutes - mnt


        ' The fraction of a minute times 60 gives the seconds. Single-precision residue can make
        ' this slightly above or below the exact value, which the rounding step absorbs.
        seconde = minute * 60
        sec = Int(seconde)
        dd2 = seconde - sec

        'rounding off the seconds; a full minute carries over
        sec = sec + IIf(dd2 >= 0.5, 1, 0)
        If sec = 60 Then sec = 0 : mnt += 1

        ' Each of the minutes and seconds takes two digits after the point, so 5 minutes 7 seconds
        ' at 12 degrees gives "12.0507". Degrees of 100 or more print all their digits.
        result = Format(natural, "00") + "." + Format(mnt, "00") + Format(sec, "00")
        Return result
    End Function
#End Region

End Class
