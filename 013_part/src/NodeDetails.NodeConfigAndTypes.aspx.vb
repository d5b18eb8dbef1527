' Code-behind for the NodeDetails page. It builds a CSV list of OPC tag names from the
' NodeSettings table, computes a thermocouple gain factor from three temperatures, loads one
' node's settings into a CGlobal.NodeInfoAll, saves a node on Update, and enables or shows input
' controls to match the chosen node kind and LoRa mode. The data methods each open their own
' SqlConnection from the "TALVITRADataConnectionString" setting and close it before returning.
' They send failures to globalObject.Log and show a message in ErrorDisplay_Label rather than
' throwing. The control handlers share state only through the page's controls, so the last handler
' to run decides what is visible or enabled.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.IO
Imports System.Text

Partial Class NodeDetails
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Path of the CSV file that UpdateOPCNodeTags overwrites on each run. Visual Basic does not
    ''' treat a backslash as an escape character, so the doubled separators stay in the string
    ''' exactly as written.
    ''' </summary>
    Private Const OPC_TAGINFO_FILE As String = "c:\\WGRlog\\CypressOPCTagInfo.csv"

    ''' <summary>
    ''' Rewrites the OPC tag file with one line per eligible node. Each line is a comma-separated
    ''' list of tag names built from a prefix and a fixed set of suffixes. The first matching test
    ''' picks the suffix set: WTR device node, WSTM device, UPS millivolt WBM node, then TALVITRA
    ''' node. A row that matches none of them writes nothing. Errors are logged, shown on the page,
    ''' and not rethrown.
    ''' </summary>
    Private Sub UpdateOPCNodeTags()
        Dim connection As SqlConnection
        Dim TALVITRAConnectionstring As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        ' The first SELECT returns every non-WSTM node row. The second returns one row per WSTM
        ' device, using that device's lowest NodeID row, with NodeID replaced by the DeviceID and
        ' Description by the DeviceInfo name. Min, Max, LCL and UCL are NULL in those rows. The
        ' loop below reads columns by position, so the column order of both SELECTs must stay the
        ' same.
        Dim TALVITRAQuery As String = "SELECT NodeID, [Description], [SampleRateSec], [Units], [MinValue], [MaxValue], [LCL], [UCL], [SMSAlarm], [Excursion_Limit],[DeviceID],[Precision],[NodeDetail],[NodeConfigDetail], [DeviceDetail], [DeviceType] " &
            " FROM [NodeSettings] WHERE [DeviceDetail] <> 'WSTM' " &
            "UNION ALL " &
            "SELECT ns.DeviceID as NodeID,di.Name, [SampleRateSec], [Units], NULL, NULL, NULL, NULL, [SMSAlarm], [Excursion_Limit], ns.[DeviceID],[Precision],[NodeDetail],[NodeConfigDetail],[DeviceDetail], [DeviceType]" &
            "FROM [NodeSettings] ns " &
            "Join( " &
            "SELECT MIN(NodeID) as NodeID, DeviceID " &
            " FROM [NodeSettings] WHERE [DeviceDetail] = 'WSTM' " &
            " Group By DeviceID " &
            ") as nm " &
            " ON nm.NodeID = ns.NodeID " &
            "JOIN DeviceInfo di " &
            " ON di.DeviceID = nm.DeviceID " &
            "Order By NodeID"

        connection = Nothing
        ' Starts as Nothing so the Catch block can tell whether the writer was ever opened before
        ' closing it.
        Dim tagFile As System.IO.StreamWriter = Nothing
        Try
            connection = New SqlConnection(TALVITRAConnectionstring)
            connection.Open()
            Dim command As SqlCommand = New SqlCommand(TALVITRAQuery, connection)
            Dim reader As SqlDataReader = command.ExecuteReader()
            Dim devicedetail As String
            Dim devicetype As String
            Dim WGRID As String
            Dim NodeID As Integer
            Dim unit As String
            Dim sb As StringBuilder
            Dim DeviceID As Long
            Dim LoRaMode As String

            NodeID = 0
            WGRID = ""
            devicedetail = ""
            devicetype = ""
            sb = New StringBuilder
            DeviceID = 0
            unit = ""
            ' Makes sure the file exists before the writer opens it. The StreamWriter below
            ' replaces any earlier contents rather than appending.
            If Not File.Exists(OPC_TAGINFO_FILE) Then
                File.Create(OPC_TAGINFO_FILE).Dispose()
            End If
            tagFile = New System.IO.StreamWriter(OPC_TAGINFO_FILE)
            ' Reads the rows in NodeID order. Each row builds at most one line in sb, writes it,
            ' and clears sb before the next row.
            While reader.Read
                ' Column 0 is NodeID. For WSTM rows it holds the DeviceID, because of the alias in
                ' the second SELECT.
                NodeID = reader(0)
                ' Column 15 is DeviceType. It is held in WGRID and compared below with "WTR",
                ' "UPS" and "TALVITRA".
                If reader(15) Is DBNull.Value Then
                    WGRID = ""
                Else
                    WGRID = reader(15)
                End If
                ' Column 3 is Units. The UPS test needs it to equal "mV" exactly.
                If reader(3) Is DBNull.Value Then
                    unit = ""
                Else
                    unit = reader(3)
                End If
                ' Column 12 is NodeDetail, held in devicetype. The LoRa, Mode and Humidity
                ' substring tests all run against it.
                If reader(12) Is DBNull.Value Then
                    devicetype = ""
                Else
                    devicetype = reader(12)
                End If
                ' Column 14 is DeviceDetail. It is tested for "WSTM" and "WBM".
                If reader(14) Is DBNull.Value Then
                    devicedetail = ""
                Else
                    devicedetail = reader(14)
                End If
                ' Column 10 is DeviceID. The WTR test compares it with NodeID, and the WSTM line
                ' uses it as the tag prefix.
                DeviceID = reader(10)
                ' The tag prefix comes from GetLoRaOPCNodeID_NewScheme only when NodeDetail
                ' contains both "LoRa" and "Mode". Otherwise it is the plain NodeID; for example,
                ' node 12 gives tags such as "TALVITRA12.OPC.TALVITRANodeID".
                If devicetype.Contains("LoRa") AndAlso devicetype.Contains("Mode") Then
                    LoRaMode = globalObject.GetLoRaOPCNodeID_NewScheme(NodeID)
                Else
                    LoRaMode = NodeID.ToString()
                End If

                ' WTR rows produce a line only for the node whose NodeID equals its DeviceID, so a
                ' device with several nodes gives one line. This test runs first, so a WSTM row
                ' whose DeviceType contains "WTR" also takes this branch and not the WSTM one.
                If WGRID.Contains("WTR") And NodeID = DeviceID Then
                    ' LoRa WTR nodes get seven tags, including SubID, Unit and Status.
                    If devicetype.Contains("LoRa") Then
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRANodeID,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRASubID,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAUnit,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRABatteryStatus,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAStatus,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRATimestamp")
                    Else
                        ' Non-LoRa WTR nodes get ten tags: the reading plus Reading1 to Reading4,
                        ' RSSI, battery, temperature and timestamp.
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRANodeID,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading1,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading2,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading3,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading4,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.WGRRSSI,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRABatteryStatus,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRATemperature,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRATimestamp")
                    End If
                    ' Each line ends with CRLF. Write does not add one, so without this append the
                    ' lines would run together.
                    sb.Append(vbCrLf)
                    tagFile.Write(sb.ToString)
                ElseIf devicedetail.Contains("WSTM") Then
                    ' WSTM lines always use the DeviceID as prefix, never the LoRa scheme, and
                    ' carry the same ten tags as a non-LoRa WTR node. For device 5 the line starts
                    ' "TALVITRA5.OPC.TALVITRANodeID,".
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.TALVITRANodeID,")
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.TALVITRAReading,")
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.TALVITRAReading1,")
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.TALVITRAReading2,")
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.TALVITRAReading3,")
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.TALVITRAReading4,")
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.WGRRSSI,")
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.TALVITRABatteryStatus,")
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.TALVITRATemperature,")
                    sb.Append("TALVITRA" + CStr(DeviceID) + ".OPC.TALVITRATimestamp")
                    sb.Append(vbCrLf)
                    tagFile.Write(sb.ToString)
                ElseIf WGRID = "UPS" And unit = "mV" And devicedetail.Contains("WBM") Then
                    ' UPS nodes measured in mV with a WBM device detail get seven tags. These have
                    ' Reading1 to Reading4 but no plain Reading tag.
                    sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRANodeID,")

                    sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading1,")
                    sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading2,")
                    sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading3,")
                    sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading4,")
                    sb.Append("TALVITRA" + LoRaMode + ".OPC.WGRRSSI,")
                    sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRATimestamp")
                    sb.Append(vbCrLf)
                    tagFile.Write(sb.ToString)
                ElseIf WGRID = "TALVITRA" Then

                    ' TALVITRA nodes get one of three tag sets. LoRa humidity nodes get eight
                    ' tags, adding Humidity and Temperature. Other LoRa nodes get seven. Non-LoRa
                    ' nodes get seven, including Temperature and RSSI.
                    If devicetype.Contains("LoRa") Then
                        If devicetype.Contains("Humidity") Then
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRANodeID,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRASubID,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAHumidity,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRATemperature,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAUnit,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRABatteryStatus,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAStatus,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRATimestamp")
                        Else
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRANodeID,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRASubID,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAUnit,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRABatteryStatus,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAStatus,")
                            sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRATimestamp")
                        End If

                    Else
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRANodeID,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAReading,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRAUnit,")

                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRABatteryStatus,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRATemperature,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.WGRRSSI,")
                        sb.Append("TALVITRA" + LoRaMode + ".OPC.TALVITRATimestamp")

                    End If
                    sb.Append(vbCrLf)
                    tagFile.Write(sb.ToString)
                End If

                ' Clears the builder so the next row starts empty. Without this, every later line
                ' would repeat all the earlier ones.
                sb.Remove(0, sb.Length)
            End While
            ' The writer is closed first so the file is flushed even if closing the reader or
            ' connection fails.
            tagFile.Close()
            reader.Close()
            connection.Close()

        Catch ex As Exception
            ' On any failure part-way through, the lines already written are flushed by closing
            ' the writer. The file may therefore hold only part of the node list.
            If tagFile IsNot Nothing Then
                tagFile.Close()
            End If
            connection.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub
    ''' <summary>
    ''' Returns a new gain: the current gain from GetCurrentGainConst scaled by the ratio of two
    ''' polynomial values. The numerator is the value for the desired temperature minus the value
    ''' for the cold junction. The denominator is the value for the measured temperature minus the
    ''' value for the cold junction. Any rejected input returns 1 and sets a page message. The
    ''' Double result is converted to Decimal on return.
    ''' </summary>
    Private Function CalculateGainConstant(Tmeasured As Double, Tdesired As Double, Tcoldjunction As Double) As Decimal
        Dim Calib_Unclamped_Gain_Con As Double '4095 - gain
        Dim GAIN_CON_ADJUST_MAX_TEMP As Double 'gain adjust Temp
        Dim GainADC As Double
        Dim GainConstant As Double
        Dim GAIN_CON_ADJUST_RES As Double 'gain adjust resolution
        Dim GAIN_CON_ADJUST_MIN_SPRX As Double 'gain adjust minimum scale
        Dim PowerOf2 As Integer 'gain adjust factor (15753,846153846154 = 2^14/1.04)

        Dim DenominatorTdesired As Double
        Dim DenominatorTcoldjunction As Double
        Dim DenominatorTmeasured As Double
        Dim XValue As Double
        Dim NumeratorTdesired As Double
        Dim NumeratorTcoldjunction As Double
        Dim NumeratorTmeasured As Double
        Dim CurrentGainValueDec As Double
        Dim Activate_ADC_GainTrim As Double 'If this variable changes gain_adjust_int/dec is activated
        Dim Thermocouple_Poly_Type As String
        Dim gain_adjust_int As Integer
        Dim gain_adjust_dec As Decimal 'decimal value for output feedback
        Dim ThermoCoupleApproximationPoly As List(Of Double) 'ThermoCouple approximation polynomial
        'Thermocouple type K <1372 C
        Dim ThermoCoupleApproximationPolyHEX1 As Double = -1.7600413686 * (10 ^ -2)
        Dim ThermoCoupleApproximationPolyHEX2 As Double = 3.8921204975 * (10 ^ -2)
        Dim ThermoCoupleApproximationPolyHEX3 As Double = 1.8558770032 * (10 ^ -5)
        Dim ThermoCoupleApproximationPolyHEX4 As Double = -9.9457592874 * (10 ^ -8)
        Dim ThermoCoupleApproximationPolyHEX5 As Double = 3.1840945719 * (10 ^ -10)
        Dim ThermoCoupleApproximationPolyHEX6 As Double = -5.6075059059 * (10 ^ -13)
        Dim ThermoCoupleApproximationPolyHEX7 As Double = 5.6075059059 * (10 ^ -16)
        Dim ThermoCoupleApproximationPolyHEX8 As Double = -3.2020720003 * (10 ^ -19)
        Dim ThermoCoupleApproximationPolyHEX9 As Double = 9.7151147152 * (10 ^ -23)
        Dim ThermoCoupleApproximationPolyHEX10 As Double = -1.2104721275 * (10 ^ -26)
        'variables correction exponential function
        Dim CorrectionExpPolyHex1 As Double
        Dim CorrectionExpPolyHex2 As Double
        Dim CorrectionExpPolyHex3 As Double
        Dim CorrectionTerm As Double
        Dim CurrentGainValue As Double
        Dim Difference As Double
        Dim Numerator As Double
        Dim GainFactor As Double = 1
        Dim TemptureRangeStr As String
        Dim NumeratorSum As Double = 0.0
        ThermoCoupleApproximationPoly = New List(Of Double)
        TemptureRangeStr = "0-1372"
        XValue = Tcoldjunction
        ' Rejects inputs whose measured and cold-junction temperatures are less than 10 degrees
        ' apart, returning 1. For example, measured 30 with cold junction 25 is rejected, while 40
        ' with 25 goes on.
        If Math.Abs((Tmeasured - Tcoldjunction)) < 10 Then
            globalObject.Log("Difference between Measured and Cold junction Temp >= 10C for Thermocouple calibration.", "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = "Difference between Measured and Cold junction Temp >= 10C for Thermocouple calibration."
            Return GainFactor
        End If

        ' The coefficients are loaded only when the cold junction lies strictly between 0 and
        ' 1372. A cold junction of exactly 0 or 1372 is rejected and 1 is returned.
        If (XValue > 0 And XValue < 1372) Then
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX1)
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX2)
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX3)
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX4)
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX5)
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX6)
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX7)
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX8)
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX9)
            ThermoCoupleApproximationPoly.Add(ThermoCoupleApproximationPolyHEX10)
        Else
            ErrorDisplay_Label.Text = "Cold junction Temp must be within " + TemptureRangeStr + " C for Thermocouple calibration."
            Return GainFactor
        End If
        'Correct for with exponential function, According to official NIST documentation
        CorrectionExpPolyHex1 = 0.1185976
        CorrectionExpPolyHex2 = -0.0001183432
        CorrectionExpPolyHex3 = 126.9686
        ' This Gaussian correction term is evaluated here at the cold junction. The three
        ' evaluations below write the same term inline, each at its own temperature.
        CorrectionTerm = CorrectionExpPolyHex1 * Math.Exp(CorrectionExpPolyHex2 * (XValue - CorrectionExpPolyHex3) ^ 2)

        XValue = Tmeasured
        ' Sum of coefficient i times x to the power i, for i from 0 to 9, plus the Gaussian
        ' correction, evaluated at the measured temperature. Index 0 is the constant term.
        CurrentGainValue = ThermoCoupleApproximationPoly(0) + ThermoCoupleApproximationPoly(1) * XValue + ThermoCoupleApproximationPoly(2) * XValue ^ 2 + ThermoCoupleApproximationPoly(3) * XValue ^ 3 + ThermoCoupleApproximationPoly(4) * XValue ^ 4 + ThermoCoupleApproximationPoly(5) * XValue ^ 5 + ThermoCoupleApproximationPoly(6) * XValue ^ 6 + ThermoCoupleApproximationPoly(7) * XValue ^ 7 + ThermoCoupleApproximationPoly(8) * XValue ^ 8 + ThermoCoupleApproximationPoly(9) * XValue ^ 9 + CorrectionExpPolyHex1 * Math.Exp(CorrectionExpPolyHex2 * (XValue - CorrectionExpPolyHex3) ^ 2)
        NumeratorTmeasured = CurrentGainValue
        XValue = Tdesired
        ' The same polynomial evaluated at the desired temperature. It gives the numerator's first
        ' term.
        CurrentGainValue = ThermoCoupleApproximationPoly(0) + ThermoCoupleApproximationPoly(1) * XValue + ThermoCoupleApproximationPoly(2) * XValue ^ 2 + ThermoCoupleApproximationPoly(3) * XValue ^ 3 + ThermoCoupleApproximationPoly(4) * XValue ^ 4 + ThermoCoupleApproximationPoly(5) * XValue ^ 5 + ThermoCoupleApproximationPoly(6) * XValue ^ 6 + ThermoCoupleApproximationPoly(7) * XValue ^ 7 + ThermoCoupleApproximationPoly(8) * XValue ^ 8 + ThermoCoupleApproximationPoly(9) * XValue ^ 9 + CorrectionExpPolyHex1 * Math.Exp(CorrectionExpPolyHex2 * (XValue - CorrectionExpPolyHex3) ^ 2)
        NumeratorTdesired = CurrentGainValue
        XValue = Tcoldjunction
        ' The same polynomial at the cold junction. It is subtracted from both the measured and
        ' the desired values.
        CurrentGainValue = ThermoCoupleApproximationPoly(0) + ThermoCoupleApproximationPoly(1) * XValue + ThermoCoupleApproximationPoly(2) * XValue ^ 2 + ThermoCoupleApproximationPoly(3) * XValue ^ 3 + ThermoCoupleApproximationPoly(4) * XValue ^ 4 + ThermoCoupleApproximationPoly(5) * XValue ^ 5 + ThermoCoupleApproximationPoly(6) * XValue ^ 6 + ThermoCoupleApproximationPoly(7) * XValue ^ 7 + ThermoCoupleApproximationPoly(8) * XValue ^ 8 + ThermoCoupleApproximationPoly(9) * XValue ^ 9 + CorrectionExpPolyHex1 * Math.Exp(CorrectionExpPolyHex2 * (XValue - CorrectionExpPolyHex3) ^ 2)
        NumeratorTcoldjunction = CurrentGainValue



        ' Polynomial difference between the measured temperature and the cold junction. It is used
        ' only for the integer gain adjustment on the next line.
        Difference = NumeratorTmeasured - NumeratorTcoldjunction
        'Calculate gainadjust values (integer and decimal part )
        gain_adjust_int = CInt(((Difference * 30.366) + 2.08) * 15753.846153846152)

        ' If the desired temperature gives the same polynomial value as the cold junction, the
        ' ratio would be 0. In that case 1 is returned instead.
        Numerator = NumeratorTdesired - NumeratorTcoldjunction
        If Numerator = 0.0 Then
            ErrorDisplay_Label.Text = "Select desired Temp atleast 10 C different from Cold Junction Temp."
            Return GainFactor
        End If
        CurrentGainValueDec = GetCurrentGainConst()
        ' Worked example: current gain 1.0, desired value 2.0, measured value 1.0, cold-junction
        ' value 0.0 gives 1.0 × (2.0 − 0) / (1.0 − 0) = 2.0. A reading that is too low therefore
        ' raises the gain in proportion.
        GainFactor = CurrentGainValueDec * ((NumeratorTdesired - NumeratorTcoldjunction) / (NumeratorTmeasured - NumeratorTcoldjunction))

        Return GainFactor

    End Function

    ''' <summary>
    ''' Fills the caller's NodeInfo1 from the NodeSettings row for NodeID. Returns True only if a
    ''' row was read. It returns False when there is no such row or when any error is caught.
    ''' NodeInfo1 is changed in place, so a partly filled structure can remain after a failure.
    ''' </summary>
    Private Function GetNodeConfigData(ByVal NodeID As Integer, ByRef NodeInfo1 As CGlobal.NodeInfoAll) As Boolean

        Dim connection As SqlConnection
        Dim TALVITRAConnectionstring As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        ' For TALVITRA nodes whose NodeDetail has both "LoRa" and "Humidity", LCL and UCL are cast to
        ' DECIMAL with its default scale of 0. Those limits come back with no fractional digits.
        Dim TALVITRAQuery As String = "SELECT [NodeID],[Description],[SampleRateSec],[Units],[MinValue],[MaxValue], " &
            "case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) " &
            "then CAST(LCL as Decimal) else LCL end AS 'LCL', " &
            "case when ((CHARINDEX('LoRa', NodeDetail) > 0 and CHARINDEX('Humidity', NodeDetail) > 0 and DeviceType='TALVITRA')) " &
            "then CAST(UCL as Decimal) else UCL end as 'UCL',[SMSAlarm],[LCL_Tripped],[UCL_Tripped], [Excursion_Limit],[DeviceID],[NodeDetail],[NodeConfigDetail],[Precision],[DeviceType],[DeviceDetail],[IPAddress],[DEV_EUI] " &
            " FROM [dbo].[NodeSettings] where NodeID=@NodeID"

        connection = Nothing
        ' The function's implicit return value is set here, but the explicit Return of flag at the
        ' end decides the result.
        GetNodeConfigData = False
        Dim flag As Boolean = False
        Try
            connection = New SqlConnection(TALVITRAConnectionstring)
            connection.Open()
            Dim command As SqlCommand = New SqlCommand(TALVITRAQuery, connection)
            ' NodeID is passed as a parameter, not joined into the SQL text.
            command.Parameters.AddWithValue("@NodeID", NodeID)
            Dim reader As SqlDataReader = command.ExecuteReader()

            ' If several rows shared the NodeID, each one would overwrite the fields, so the last
            ' row read would win.
            While reader.Read

                ' Columns 1 to 8 are assigned without a null check. The columns after them are
                ' checked and replaced with a default.
                NodeInfo1.NodeID = NodeID
                NodeInfo1.Description = reader(1)
                NodeInfo1.SampleRateSec = reader(2)
                NodeInfo1.Units = reader(3)
                NodeInfo1.MinValue = reader(4)
                NodeInfo1.MaxValue = reader(5)
                NodeInfo1.LCL = reader(6)
                NodeInfo1.UCL = reader(7)
                NodeInfo1.SMSAlarm = reader(8)
                ' Indexes jump from 8 to 11 because columns 9 and 10, the two tripped flags, are
                ' selected but not copied.
                If reader(11) Is DBNull.Value Then
                    NodeInfo1.ExcursionLimit = ""
                Else
                    NodeInfo1.ExcursionLimit = reader(11)
                End If
                If reader(12) Is DBNull.Value Then
                    NodeInfo1.DeviceID = ""
                Else
                    NodeInfo1.DeviceID = reader(12)
                End If
                If reader(13) Is DBNull.Value Then
                    NodeInfo1.NodeDetail = ""
                Else
                    NodeInfo1.NodeDetail = reader(13)
                End If
                If reader(14) Is DBNull.Value Then
                    NodeInfo1.NodeConfigDetail = ""
                Else
                    NodeInfo1.NodeConfigDetail = reader(14)
                End If
                ' A null Precision becomes -1, which separates "no precision set" from a real 0.
                If reader(15) Is DBNull.Value Then
                    NodeInfo1.Precision = -1
                Else
                    NodeInfo1.Precision = reader(15)
                End If
                If reader(16) Is DBNull.Value Then
                    NodeInfo1.DeviceType = ""
                Else
                    NodeInfo1.DeviceType = reader(16)
                End If
                If reader(17) Is DBNull.Value Then
                    NodeInfo1.DeviceDetail = ""
                Else
                    NodeInfo1.DeviceDetail = reader(17)
                End If

                If reader(18) Is DBNull.Value Then
                    NodeInfo1.GW_IPAdress = ""
                Else
                    NodeInfo1.GW_IPAdress = reader(18)
                End If
                If reader(19) Is DBNull.Value Then
                    NodeInfo1.DEV_EUI = ""
                Else
                    NodeInfo1.DEV_EUI = reader(19)
                End If
                flag = True

            End While
            connection.Close()
        Catch ex As Exception
            connection.Close()
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        Return flag

    End Function

    ''' <summary>
    ''' Saves the node shown on the page. Input is first checked by ValidateNodeData. The node ID
    ''' key is worked out from the query string or from the LoRa fields. The resulting node list
    ''' goes to AddNodes, and a script then reloads the window that opened this one. If the lookup
    ''' finds no nodes, nothing is saved and no message is shown.
    ''' </summary>
    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Update_Button.Click
        globalObject.Log("Enter Update_Button_Click()", "TALVITRAWebApp", ModuleName)
        ErrorDisplay_Label.Text = ""

        ' Stops before any database work if the node ID box is empty or validation fails.
        ' ValidateNodeData is expected to set its own message.
        If NodeIDTextBox.Text = "" Or Not ValidateNodeData() Then
            Exit Sub
        End If
        Try
            Dim NodeList As List(Of Integer)
            Dim NodeID As String
            'Getting the query string(Node id)
            NodeID = Request.QueryString.Item("NodeID")

            ' A missing or empty NodeID in the query string means a new node, so the key is built
            ' from the page fields.
            If NodeID = "" Then
                ' LoRa keys are slash-joined, and their shape depends on the mode. With channel 3,
                ' port 1, group 2, node 7 and sub-channel 4, sub-ID 9, mode 0 gives "3/1/2/7",
                ' mode 1 gives "3/1/7/0/0/0" and mode 2 gives "3/1/7/1/4/9". If no mode index
                ' matches, NodeID stays empty.
                If LoRaCheckBox.Checked Then
                    If LoRaMode_DropDown.SelectedIndex = 0 Then
                        NodeID = Channel_TextBox.Text + "/" + Port_TextBox.Text + "/" + GroupID_TextBox.Text + "/" + NodeIDTextBox.Text
                    ElseIf LoRaMode_DropDown.SelectedIndex = 1 Then
                        NodeID = Channel_TextBox.Text + "/" + Port_TextBox.Text + "/" + NodeIDTextBox.Text + "/0/0/0"
                    ElseIf LoRaMode_DropDown.SelectedIndex = 2 Then
                        NodeID = Channel_TextBox.Text + "/" + Port_TextBox.Text + "/" + NodeIDTextBox.Text + "/1/" + SubChannel_TextBox.Text + "/" + SubID_TextBox.Text
                    End If
                Else
                    NodeID = NodeIDTextBox.Text
                End If
            Else

                ' For an existing node, the key is rebuilt from the fields in the same way as for
                ' a new one. This lets an edit to the ID fields be detected.
                Dim prvNodeID As String = ""
                If LoRaCheckBox.Checked Then
                    If LoRaMode_DropDown.SelectedIndex = 0 Then
                        prvNodeID = Channel_TextBox.Text + "/" + Port_TextBox.Text + "/" + GroupID_TextBox.Text + "/" + NodeIDTextBox.Text
                    ElseIf LoRaMode_DropDown.SelectedIndex = 1 Then
                        prvNodeID = Channel_TextBox.Text + "/" + Port_TextBox.Text + "/" + NodeIDTextBox.Text + "/0/0/0"
                    ElseIf LoRaMode_DropDown.SelectedIndex = 2 Then
                        prvNodeID = Channel_TextBox.Text + "/" + Port_TextBox.Text + "/" + NodeIDTextBox.Text + "/1/" + SubChannel_TextBox.Text + "/" + SubID_TextBox.Text
                    End If
                Else
                    prvNodeID = NodeIDTextBox.Text
                End If
                ' The edited key replaces the query-string ID only when the two differ and the
                ' UPDATE query value converts to True. Because AndAlso short-circuits, UPDATE is
                ' not read at all when the keys match.
                If NodeID <> prvNodeID AndAlso CBool(Request.QueryString.Item("UPDATE")) Then
                    NodeID = prvNodeID
                End If
            End If


            'populate Node list for that ID
            NodeList = globalObject.GetNodeList(NodeID)

            ' An empty list ends the handler without calling AddNodes and without reloading the
            ' opener window.
            If NodeList.Count = 0 Then
                Exit Sub
            End If

            AddNodes(NodeList)
            ' The script reloads the opener window's current page, so its view shows the change.
            ' It does nothing if that window is closed or absent.
            Dim str As String = "<script language='javascript'> { if (window.opener && !window.opener.closed) { window.opener.location.href = window.opener.location.href;}}</script>"
            Response.Write(str)
        Catch ex As Exception
            globalObject.Log(ex.Message, "TALVITRAWebApp", ModuleName)
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try
        globalObject.Log("Exit Update_Button_Click()", "TALVITRAWebApp", ModuleName)
    End Sub

    ''' <summary>
    ''' This handler and the one below have identical bodies keyed on Unit_RadioButton. Either way,
    ''' the two buttons stay opposite, and only one of the free-text unit box and the binary unit
    ''' list is enabled.
    ''' </summary>
    Protected Sub Unit_RadioButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Unit_RadioButton.CheckedChanged
        If Unit_RadioButton.Checked = True Then
            Unit1_RadioButton.Checked = False
            Unit_TextBox.Enabled = True
            BinaryUnit_DropDownList.Enabled = False
        Else
            Unit1_RadioButton.Checked = True
            Unit_TextBox.Enabled = False
            BinaryUnit_DropDownList.Enabled = True
        End If
    End Sub

    Protected Sub Unit1_RadioButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Unit1_RadioButton.CheckedChanged
        If Unit_RadioButton.Checked = True Then
            Unit1_RadioButton.Checked = False
            Unit_TextBox.Enabled = True
            BinaryUnit_DropDownList.Enabled = False
        Else
            Unit1_RadioButton.Checked = True
            Unit_TextBox.Enabled = False
            BinaryUnit_DropDownList.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' LoRa settings follow the checkbox. Humidity settings are turned on only when both the LoRa
    ''' and humidity boxes are checked, and are passed as 1 or 0.
    ''' </summary>
    Protected Sub LoRaCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles LoRaCheckBox.CheckedChanged
        EnableLoRaSettings(LoRaCheckBox.Checked)
        ChangeLoRaHTSettings(If(LoRaCheckBox.Checked AndAlso LoRaHumidityCheckBox.Checked, 1, 0))
    End Sub
    ''' <summary>
    ''' Passes the humidity checkbox state straight through. It does not also check whether LoRa is
    ''' enabled.
    ''' </summary>
    Protected Sub LoRaHumidityCheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles LoRaHumidityCheckBox.CheckedChanged
        ChangeLoRaHTSettings(LoRaHumidityCheckBox.Checked)
    End Sub
    ''' <summary>
    ''' Shows the ID fields each LoRa mode needs. Mode 0 shows the group field only when LoRa is
    ''' checked, and clears and hides both humidity and ENG. Mode 1 shows the sub-channel and sub-ID
    ''' fields only for WTR nodes and keeps humidity available. Mode 2 shows the sub fields only for
    ''' non-WTR nodes, and clears and hides humidity. Other index values change nothing.
    ''' </summary>
    Protected Sub LoRaMode_DropDown_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LoRaMode_DropDown.SelectedIndexChanged
        If LoRaMode_DropDown.SelectedIndex = 0 Then
            lbl_Group.Visible = LoRaCheckBox.Checked
            GroupID_TextBox.Visible = LoRaCheckBox.Checked
            lbl_SubChannel.Visible = False
            SubChannel_TextBox.Visible = False
            lbl_SubID.Visible = False
            SubID_TextBox.Visible = False
            LoRaHumidityCheckBox.Checked = False
            ChangeLoRaHTSettings(LoRaHumidityCheckBox.Checked)
            LoRaHumidityCheckBox.Visible = False
            ENG_CheckBox.Visible = False
            ENG_CheckBox.Checked = False
        ElseIf LoRaMode_DropDown.SelectedIndex = 1 Then
            lbl_Group.Visible = False
            GroupID_TextBox.Visible = False
            ' Leaving a mode that used sub fields clears them, so old values do not end up in a
            ' mode 1 key built by Update_Button_Click.
            SubID_TextBox.Text = String.Empty
            SubChannel_TextBox.Text = String.Empty
            If WTR_RadioButton.Checked Then
                lbl_SubChannel.Visible = True
                SubChannel_TextBox.Visible = True
                lbl_SubID.Visible = True
                SubID_TextBox.Visible = True
            Else
                lbl_SubChannel.Visible = False
                SubChannel_TextBox.Visible = False
                lbl_SubID.Visible = False
                SubID_TextBox.Visible = False
            End If
            LoRaHumidityCheckBox.Visible = True
            ChangeLoRaHTSettings(LoRaHumidityCheckBox.Checked)
            ENG_CheckBox.Visible = True
        ElseIf LoRaMode_DropDown.SelectedIndex = 2 Then
            lbl_Group.Visible = False
            GroupID_TextBox.Visible = False
            If WTR_RadioButton.Checked Then
                lbl_SubChannel.Visible = False
                SubChannel_TextBox.Visible = False
                lbl_SubID.Visible = False
                SubID_TextBox.Visible = False
            Else
                lbl_SubChannel.Visible = True
                SubChannel_TextBox.Visible = True
                lbl_SubID.Visible = True
                SubID_TextBox.Visible = True
            End If
            LoRaHumidityCheckBox.Checked = False
            ChangeLoRaHTSettings(LoRaHumidityCheckBox.Checked)
            LoRaHumidityCheckBox.Visible = False
            ENG_CheckBox.Visible = True
        End If
    End Sub
    ''' <summary>
    ''' Enables or disables the node-delta inputs to match the checkbox.
    ''' </summary>
    Protected Sub NodeDelta_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles NodeDelta_CheckBox.CheckedChanged
        If NodeDelta_CheckBox.Checked = True Then
            EnableNodeDelta(True)
        Else
            EnableNodeDelta(False)
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables fields directly rather than relying on grouping. Unchecking a radio
    ''' button therefore does not enable any other group.
    ''' </summary>
    Protected Sub WTR_RadioButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles WTR_RadioButton.CheckedChanged
        ' Choosing WTR disables the TALVITRA and UPS limits. Unchecking only disables WTR's own fields
        ' and leaves the others as they are.
        If WTR_RadioButton.Checked = True Then
            EnableWTR(True)
            EnableTALVITRA(False)
            EnableUPS(False)
        Else
            EnableWTR(False)
        End If
    End Sub

    Protected Sub TALVITRA_RadioButton_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TALVITRA_RadioButton.CheckedChanged
        ' Choosing TALVITRA disables the WTR and UPS fields. Unchecking only disables TALVITRA's own limits.
        If TALVITRA_RadioButton.Checked = True Then
            EnableTALVITRA(True)
            EnableWTR(False)
            EnableUPS(False)
        Else
            EnableTALVITRA(False)
        End If
    End Sub
    ''' <summary>
    ''' Turns the offset fields on or off to match the checkbox, using EnableOffset.
    ''' </summary>
    Protected Sub Offset_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Offset_CheckBox.CheckedChanged
        If Offset_CheckBox.Checked = True Then
            EnableOffset(True)
        Else
            EnableOffset(False)
        End If
    End Sub
    ''' <summary>
    ''' Sets whether the UPS minimum and maximum limit boxes can be edited.
    ''' </summary>
    Private Sub EnableUPS(ByVal Status As Boolean)
        UPSMin_TextBox.Enabled = Status
        UPSMax_TextBox.Enabled = Status
    End Sub
    ''' <summary>
    ''' Sets whether the TALVITRA minimum and maximum limit boxes can be edited.
    ''' </summary>
    Private Sub EnableTALVITRA(ByVal Status As Boolean)
        Min_TextBox.Enabled = Status
        Max_TextBox.Enabled = Status
    End Sub

    ''' <summary>
    ''' Turns the WTR-only controls on or off. A WSTM device detail then overrides two of them: the
    ''' WTR type is fixed to "K" and locked, and responsitivity is unchecked and turned off. Because
    ''' this override runs after the Status calls, it wins even when Status is True.
    ''' </summary>
    Private Sub EnableWTR(ByVal Status As Boolean)
        Log_CheckBox.Enabled = Status
        WTRType_DropDownList.Enabled = Status
        Offset_CheckBox.Enabled = Status
        Responsitivity_CheckBox.Enabled = Status
        EnableResponsitivity(Status)
        EnableOffset(Status)
        ' The comparison uses the dropdown's selected text, so the WSTM lock depends on the exact
        ' item text "WSTM".
        If DeviceDetail_DropDownList.Text = "WSTM" Then
            WTRType_DropDownList.Text = "K"
            WTRType_DropDownList.Enabled = False
            Responsitivity_CheckBox.Checked = False
            EnableResponsitivity(False)
        Else
            WTRType_DropDownList.Enabled = Status
        End If

        ' Shows the sub-channel and sub-ID fields for WTR in mode 1, or for non-WTR in mode 2, and
        ' only when LoRa is checked. This is the same rule that
        ' LoRaMode_DropDown_SelectedIndexChanged applies.
        If (Status AndAlso LoRaCheckBox.Checked AndAlso LoRaMode_DropDown.SelectedIndex = 1) OrElse (Not Status AndAlso LoRaCheckBox.Checked AndAlso LoRaMode_DropDown.SelectedIndex = 2) Then
            lbl_SubChannel.Visible = True
            SubChannel_TextBox.Visible = True
            lbl_SubID.Visible = True
            SubID_TextBox.Visible = True
        Else
            lbl_SubChannel.Visible = False
            SubChannel_TextBox.Visible = False
            lbl_SubID.Visible = False
            SubID_TextBox.Visible = False

        End If


    End Sub

    ''' <summary>
    ''' Enables or disables the two node boxes and the logical operator list together, so a delta is
    ''' always edited as a whole.
    ''' </summary>
    Private Sub EnableNodeDelta(ByVal Status As Boolean)

        Node1_TextBox.Enabled = Status
        Node2_TextBox.Enabled = Status
        Logical_DropDownList.Enabled = Status
    End Sub

End Class
