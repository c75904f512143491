' Opens a connection to a meter over a Silicon Labs HID link with a fixed vendor and product ID,
' picks a meter driver from a four-character model code, and checks that the meter's reported
' project number matches the expected ID. It can then clear memory, set the clock or download
' records into a DataTable. The constructor sets MeterID, and ComWithMeter must succeed before
' clearMemory, setTime or getLastNRecord, because those methods all use myMeter. disConnect
' releases the meter and the connection that ComWithMeter created.
Imports TeldaLor.PcLink.Connection
Imports TeldaLor.PcLink.Meter
Imports TeldaLor.PcLink.Meter.Record

Public Class DownLoadPCLinkLib
    Const MeterVID As UShort = &H10C4
    Const MeterPID As UShort = &HEA80
    ''' <summary>
    ''' Shared by every instance, so a later ComWithMeter on any instance replaces it, and
    ''' disConnect on any instance closes whichever connection is current.
    ''' </summary>
    Shared myConn As SiliconLabHIDConnection
    Dim myMeter As AbstractMeter
    Dim MeterID As String

    ''' <summary>
    ''' Trims the ID to four characters only when it has at least six, keeping the characters at
    ''' positions 2 to 5, so "AB4243XY" becomes "4243". Shorter IDs are kept unchanged.
    ''' </summary>
    Public Sub New(ByVal MName As String)
        Dim d As New GetData
        MeterID = d.getMeterID(MName)
        If MeterID.Length >= 6 Then
            MeterID = MeterID.Substring(2, 4)
        End If
    End Sub

    Public Function ComWithMeter() As Boolean
        Dim flag As Boolean = False
        Try
            ' added for Accu-Chek
            Dim Model4Accu As String = "0000"
            ' Derives the model code again from MeterID: "4243" gives "4243" and "42435" gives
            ' "4243". An ID shorter than four characters makes Substring throw, and the outer
            ' Catch then returns False.
            If MeterID.Length > 6 Then
                Model4Accu = MeterID.Substring(2, 4)
            Else
                Model4Accu = MeterID.Substring(0, 4)
            End If

            ' Known models get a fixed driver class and baud rate. Any other code leaves
            ' MeterManager to detect the meter type from the live connection.
            Select Case Model4Accu
                Case "4243", "4223"
                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BR9600) '19200取巧方式，寫在function裡
                    myMeter = New Td4243(myConn, 7, 50, 500, 3)
                    ' For these driver models, success depends only on the return value of
                    ' Connect.
                    flag = myMeter.Connect
                Case "4222", "4225", "4207"
                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BR9600)   '19200取巧方式，寫在function裡
                    myMeter = New Td4222(myConn, 1, 50, 1000, 1)
                    flag = myMeter.Connect
                Case "4255"
                    myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BR19200) '19200取巧方式，寫在function裡
                    myMeter = New GenBgmMeter(myConn, 1, 50, 500, 2)
                    flag = myMeter.Connect
                ' Model 3018 first tries auto-detection at 19200. If that throws or no connection
                ' could be created, it falls back to the Td3018_527 driver at 9600.
                Case "3018"
                    myConn = ConnectionManager.CreateSiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BR19200)   '19200取巧方式，寫在function裡

                    ' CreateSiliconLabHIDConnection can return Nothing. In that case flag stays
                    ' False and control goes on to the 9600 fallback below.
                    If myConn IsNot Nothing Then
                        Try
                            myMeter = MeterManager.GetConnectedMeter(myConn)
                            flag = True
                        Catch
                            flag = False
                            myConn.DisconnectMeter()

                        End Try
                    End If

                    If flag = False Then
                        myConn = New SiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BR9600)
                        myMeter = New Td3018_527(myConn, 10, 50, 500, 1)
                        ' The return value of Connect is ignored here. Success is decided instead
                        ' by whether the GetMemoryData(0, 0) probe below completes without
                        ' throwing.
                        myMeter.Connect()
                        Try
                            myMeter.GetMemoryData(0, 0)
                            flag = True
                        Catch
                            flag = False
                            myConn.DisconnectMeter()

                        End Try
                    End If
                Case Else
                    ' If no connection is created, flag stays False. If GetConnectedMeter throws,
                    ' the outer Catch returns False.
                    myConn = ConnectionManager.CreateSiliconLabHIDConnection(MeterVID, MeterPID, BaudRateType.BR19200)   '19200取巧方式，寫在function裡

                    If myConn IsNot Nothing Then
                        myMeter = MeterManager.GetConnectedMeter(myConn)
                        flag = True
                    End If
            End Select


            ' Confirms the meter's project number against the full MeterID, not against
            ' Model4Accu, ignoring case. For example, MeterID "4243" with project "4243" gives
            ' True, and with project "4222" gives False. The only exception is MeterID "3223",
            ' which also accepts project "3217".
            If flag = True Then
                Dim info As MeterInfo = myMeter.GetMeterInfo
                Console.WriteLine(info.ProjectNo.ToLower)
                Console.WriteLine(MeterID.ToLower)
                If MeterID.ToLower = "3223" Then
                    If info.ProjectNo.ToLower = "3217" Or info.ProjectNo.ToLower = "3223" Then
                        flag = True
                    Else
                        flag = False
                    End If
                ElseIf info.ProjectNo.ToLower = MeterID.ToLower Then
                    flag = True
                Else
                    flag = False
                End If
            End If
            Return flag
        Catch ex As Exception
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Each disconnect is guarded by a null check. On a fresh instance this does nothing unless
    ''' another instance has already set the shared myConn.
    ''' </summary>
    Public Sub disConnect()
        If Not (myMeter Is Nothing) Then
            myMeter.Disconnect()
        End If
        If Not (myConn Is Nothing) Then
            myConn.DisconnectMeter()
        End If
    End Sub

    ''' <summary>
    ''' Casts the byte to the MeterUserNo enum. Any failure returns False, including the
    ''' NullReferenceException thrown when ComWithMeter has not set myMeter.
    ''' </summary>
    Public Function clearMemory(ByVal extendID As Byte) As Boolean
        Try
            Dim userID As MeterUserNo = CType(extendID, MeterUserNo)
            myMeter.ClearAllRecords(userID)
            Return True
        Catch
            Return False
        End Try

    End Function

    Public Function setTime(ByVal mDT As DateTime) As Boolean
        Try
            myMeter.SetDateTime(mDT)
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function getLastNRecord(ByVal N As Short) As DataTable
        ' Uses user number 1.
        Return getLastNRecord(N, 1)
    End Function

    ''' <summary>
    ''' Rows are filled by column index, so the order of these Columns.Add calls defines indices 0
    ''' to 7 used below.
    ''' </summary>
    Public Function getLastNRecord(ByVal N As Short, ByVal userNo As Short) As DataTable
        Dim i As Integer
        Dim DSResultState As New DownLoadState
        Dim meterUser As MeterUserNo = CType(userNo, MeterUserNo)
        Dim dt As New DataTable
        dt.Columns.Add("MDate")
        dt.Columns.Add("MTime")
        dt.Columns.Add("MType")
        dt.Columns.Add("MValue1")
        dt.Columns.Add("MValue2")
        dt.Columns.Add("MValue3")
        dt.Columns.Add("MBGType")
        dt.Columns.Add("MNote")

        Try
            Dim newRow As DataRow
            ' Code for TD-4222B get last N record
            Dim RetNum As Integer
            ' For model "4255", the count is adjusted: 65535 means no records and becomes 0, and
            ' any other value is increased by one, so a reported 9 leads to 10 reads.
            RetNum = myMeter.GetRecordAmount(meterUser)
            If MeterID = "4255" Then
                If RetNum = 65535 Then
                    RetNum = 0
                Else
                    RetNum += 1
                End If
            End If

            ' A count of 0 or 65535 shows the no-data message and returns Nothing, and a negative
            ' count shows the DLL error message. In both cases the caller gets the same Nothing it
            ' gets on an exception.
            If RetNum = 0 Or RetNum = 65535 Then
                MsgBox(MainForm.Default.rm.GetString("Msg_NoDataInMeter"), , MainForm.Default.rm.GetString("FormTitle"))
                Return Nothing
            ElseIf RetNum < 0 Then
                MsgBox(MainForm.Default.rm.GetString("Msg_DllError"), , MainForm.Default.rm.GetString("FormTitle"))
                Return Nothing
            Else
                ' Caps the number of reads at N, so 120 stored records with N = 50 reads indices 0
                ' to 49. An N of zero makes the loop run no times, and an empty table is returned.
                RetNum = Math.Min(RetNum, N)

                DSResultState.Owner = Form.ActiveForm
                DSResultState.Label1.Text = "abc"
                DSResultState.ProgressBar1.Maximum = RetNum
                DSResultState.Show()

                ' get newest n-record
                Dim OldRecord As AbstractRecord
                Dim td4222Record As Td4222BloodGlucose
                Dim bgRecord As BloodGlucose
                Dim bpRecord As BloodPressure
                Dim tempRecord As Temperature
                Dim recordTypeKnown As Boolean = True

                For i = 0 To RetNum - 1
                    If i > RetNum - 1 Then
                        Exit For
                    End If

                    DSResultState.setContent("Download # " & (i + 1).ToString)

                    newRow = dt.NewRow
                    OldRecord = myMeter.GetRecord(i, meterUser)
                    If OldRecord IsNot Nothing Then
                        ' Records are matched by a substring of their full type name.
                        ' Td4222BloodGlucose must be tested before "BloodGlucose", because its
                        ' name also contains that text.
                        If OldRecord.GetType().ToString().Contains("Td4222BloodGlucose") Then
                            td4222Record = CType(OldRecord, Td4222BloodGlucose)
                            Dim d As DateTime = td4222Record.MeasureDateTime

                            ' Date and time parts are not zero-padded, so month 3, day 5 at 8:07
                            ' becomes "year/3/5" and "8:7".
                            newRow(0) = d.Year.ToString & "/" & d.Month.ToString & "/" & d.Day.ToString
                            newRow(1) = d.Hour.ToString & ":" & d.Minute.ToString
                            ' The MType column encodes the record kind: "1" for glucose, "2" for
                            ' blood pressure, and "60" or "61" for temperature.
                            newRow(2) = "1"
                            newRow(3) = td4222Record.Glucose.ToString
                            newRow(4) = "0"
                            newRow(5) = "0"
                            ' Gen, AC, PC and QC map to MBGType values 0 to 3, and only AC and PC
                            ' get a note. Any other value leaves columns 6 and 7 unset in the row.
                            Select Case td4222Record.BGTypeData
                                Case BloodGlucoseType.Gen
                                    newRow(6) = "0"
                                    newRow(7) = ""
                                Case BloodGlucoseType.AC
                                    newRow(6) = "1"
                                    newRow(7) = "AC"
                                Case BloodGlucoseType.PC
                                    newRow(6) = "2"
                                    newRow(7) = "PC"
                                Case BloodGlucoseType.QC
                                    newRow(6) = "3"
                                    newRow(7) = ""
                            End Select
                        ElseIf OldRecord.GetType().ToString().Contains("BloodGlucose") Then
                            bgRecord = CType(OldRecord, BloodGlucose)
                            Dim d As DateTime = bgRecord.MeasureDateTime

                            newRow(0) = d.Year.ToString & "/" & d.Month.ToString & "/" & d.Day.ToString
                            newRow(1) = d.Hour.ToString & ":" & d.Minute.ToString
                            newRow(2) = "1"
                            newRow(3) = bgRecord.Glucose.ToString
                            newRow(4) = "0"
                            newRow(5) = "0"
                            Select Case bgRecord.BGTypeData
                                Case BloodGlucoseType.Gen
                                    newRow(6) = "0"
                                    newRow(7) = ""
                                Case BloodGlucoseType.AC
                                    newRow(6) = "1"
                                    newRow(7) = "AC"
                                Case BloodGlucoseType.PC
                                    newRow(6) = "2"
                                    newRow(7) = "PC"
                                Case BloodGlucoseType.QC
                                    newRow(6) = "3"
                                    newRow(7) = ""
                            End Select
                        ElseIf OldRecord.GetType().ToString().Contains("BloodPressure") Then
                            bpRecord = CType(OldRecord, BloodPressure)
                            Dim d As DateTime = bpRecord.MeasureDateTime
                            newRow(0) = d.Year.ToString & "/" & d.Month.ToString & "/" & d.Day.ToString
                            newRow(1) = d.Hour.ToString & ":" & d.Minute.ToString
                            ' For blood pressure, MValue1 to MValue3 hold systolic, diastolic and
                            ' pulse.
                            newRow(2) = "2"
                            newRow(3) = bpRecord.Systolic.ToString
                            newRow(4) = bpRecord.Diastolic.ToString
                            newRow(5) = bpRecord.Pulse.ToString
                            newRow(6) = "0"
                            newRow(7) = ""
                        ElseIf OldRecord.GetType().ToString().Contains("Temperature") Then
                            tempRecord = CType(OldRecord, Temperature)
                            Dim d As DateTime = tempRecord.MeasureDateTime
                            newRow(0) = d.Year.ToString & "/" & d.Month.ToString & "/" & d.Day.ToString
                            newRow(1) = d.Hour.ToString & ":" & d.Minute.ToString
                            ' Forehead maps to "61". Ear and every other temperature type map to
                            ' "60".
                            Select Case tempRecord.ObjectType
                                Case TemperatureType.Ear
                                    newRow(2) = "60"
                                Case TemperatureType.Forehead
                                    newRow(2) = "61"
                                Case Else
                                    newRow(2) = "60"
                            End Select
                            ' MValue1 holds the object temperature and MValue2 holds the ambient
                            ' temperature.
                            newRow(3) = tempRecord.ObjectTemperature.ToString
                            newRow(4) = tempRecord.AmbientTemperature.ToString
                            newRow(5) = "0"
                            newRow(6) = "0"
                            newRow(7) = ""
                        Else
                            ' The flag is never reset once set. The check after the If shows a
                            ' message and stops the loop, keeping only the rows added before this
                            ' record.
                            recordTypeKnown = False
                        End If
                    Else
                        ' A Nothing record also ends the download early, and the partial table is
                        ' still returned.
                        MsgBox(MainForm.Default.rm.GetString("Msg_ReadMeterData"), , MainForm.Default.rm.GetString("FormTitle"))
                        Exit For
                    End If

                    If recordTypeKnown = True Then
                        dt.Rows.Add(newRow)
                    Else
                        MsgBox(MainForm.Default.rm.GetString("Msg_ReadMeterData"), , MainForm.Default.rm.GetString("FormTitle"))
                        Exit For
                    End If
                Next

            End If
            ' The progress form is closed on both the normal path and the exception path.
            DSResultState.Close()
            Return dt
        Catch
            ' Any exception during the download discards the rows read so far and returns Nothing.
            MsgBox("GetLastNRecord Error", , MainForm.Default.rm.GetString("FormTitle"))
            DSResultState.Close()
            Return Nothing
        End Try
    End Function


End Class  '' end Class
