' Tests of C7000.SDK against the stand-in meter (stubs/SkCommIo.c). Each case writes the meter file
' that C7000_STANDIN_METER names; the run ends with one line "N passed, N failed".

Module SdkTests

    ''' <summary>
    ''' One file in the temporary folder serves every case; each Meter call replaces its whole
    ''' content, so a case sees only the keys it wrote last.
    ''' </summary>
    Private ReadOnly MeterFile As String = IO.Path.Combine(IO.Path.GetTempPath(), "elbera-c7000-sdk-test-meter.txt")

    Function Main() As Integer
        ' Set in this process before any SDK object exists, so every SDK created below is pointed
        ' at this meter file.
        Environment.SetEnvironmentVariable("C7000_STANDIN_METER", MeterFile)
        Dim cases As New List(Of KeyValuePair(Of String, Action)) From {
            TestCase("connect checks the model and needs a device", AddressOf ConnectTests),
            TestCase("device info decodes state, remote and ring", AddressOf DeviceInfoTests),
            TestCase("remote mode switches on and off", AddressOf RemoteModeTests),
            TestCase("configuration round trip with and without the SC step", AddressOf ConfigurationTests),
            TestCase("measuring and result parsing with limits and peak wavelength", AddressOf MeasurementTests),
            TestCase("low-lux and Under/Over rules", AddressOf LightLimitTests),
            TestCase("TM-30, SSI and TLCI by CCT range, N/A below firmware 25", AddressOf ExtendedResultTests),
            TestCase("stop standby and disconnect", AddressOf StopAndDisconnectTests)
        }
        Dim passed As Integer = 0, failed As Integer = 0
        ' Each case runs in its own Try, so a failed Check or any other exception counts one
        ' failure and the loop goes on; the first failing Check ends its case, so later checks in
        ' it do not run and its SK_Disconnect is skipped.
        For Each test In cases
            Try
                test.Value.Invoke()
                passed += 1
                Console.WriteLine("pass  " & test.Key)
            Catch errorValue As Exception
                failed += 1
                Console.WriteLine("FAIL  " & test.Key & ": " & errorValue.Message)
            End Try
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        ' Exit code 0 only when no case failed, 1 otherwise.
        Return If(failed = 0, 0, 1)
    End Function

    Private Function TestCase(name As String, test As Action) As KeyValuePair(Of String, Action)
        Return New KeyValuePair(Of String, Action)(name, test)
    End Function

    Private Sub Check(condition As Boolean, name As String)
        If Not condition Then Throw New InvalidOperationException("Test failed: " & name)
    End Sub

    ''' <summary>
    ''' With no arguments this writes an empty file, so Connected() runs the meter on whatever
    ''' values it falls back to for every key; the firmware-24 case relies on such a fallback when
    ''' it expects x 0.3127 without writing x.
    ''' </summary>
    Private Sub Meter(ParamArray lines As String())
        IO.File.WriteAllLines(MeterFile, lines)
    End Sub

    Private Function Connected(ParamArray lines As String()) As SDK
        Meter(lines)
        Dim sdk As New SDK()
        Check(sdk.SK_Connect() = SKF_STATUS_COM.SUCCESS, "the stand-in meter connects")
        Return sdk
    End Function

    Private Function Info(sdk As SDK) As SKS_DEVICE_INFO
        Dim value As New SKS_DEVICE_INFO()
        Check(sdk.SK_GetDeviceInfo(value) = SKF_STATUS_COM.SUCCESS, "device info is read")
        Return value
    End Function

    Private Function Measure(sdk As SDK) As SKS_MEAS_RESULT
        Check(sdk.SK_StartMeasuring() = SKF_STATUS_COM.SUCCESS, "measuring starts")
        ' Do While tests the status before sleeping, so a meter that is no longer busy, as with
        ' measuring_ms=0, is read without any wait.
        Do While Info(sdk).Status = SKF_STATUS_DEVICE.BUSY_MEASURING
            Threading.Thread.Sleep(20)
        Loop
        Dim result As New SKS_MEAS_RESULT()
        ' These are the same four arrays the example program allocates; SK_GetMeasuringResult is
        ' expected to fill them in place, since later checks index Ri(14), HueBins(3) and both
        ' spectra.
        result.ColorRenditionIndexes.Ri = New String(SKF_CRI_COUNT - 1) {}
        result.TM30.HueBins = New SKS_TM30_HUE_BIN_VECTOR(SKF_TM30_BINS_COUNT - 1) {}
        result.SpectralData_1nm = New Single(SKF_WAVELENGTH_1NM_COUNT - 1) {}
        result.SpectralData_5nm = New Single(SKF_WAVELENGTH_5NM_COUNT - 1) {}
        Check(sdk.SK_GetMeasuringResult(result) = SKF_STATUS_COM.SUCCESS, "the result is read")
        Return result
    End Function

    Private Sub ConnectTests()
        Connected().SK_Disconnect()
        ' Each refusal uses a fresh SDK with no Disconnect, since the connect it tests is expected
        ' to fail.
        Meter("model=C-800")
        Check(New SDK().SK_Connect() = SKF_STATUS_COM.NO_DEVICE, "another model is refused")
        Meter("connected=0")
        Check(New SDK().SK_Connect() = SKF_STATUS_COM.NO_DEVICE, "no device gives NO_DEVICE")
    End Sub

    Private Sub DeviceInfoTests()
        Dim sdk As SDK = Connected("state=dark", "ring=cal")
        Dim value As SKS_DEVICE_INFO = Info(sdk)
        Check(value.Status = SKF_STATUS_DEVICE.BUSY_DARK_CALIBRATION AndAlso value.Ring = SKF_STATUS_RING.CAL, "dark calibration at CAL")
        ' The file is rewritten while sdk stays connected, so these checks expect each
        ' SK_GetDeviceInfo to read the file as it stands at that call.
        Meter("state=hwerror", "ring=high")
        value = Info(sdk)
        Check(value.Status = SKF_STATUS_DEVICE.ERROR_HW AndAlso value.Ring = SKF_STATUS_RING.HIGH, "hardware error at HIGH")
        Meter("state=outofrange", "ring=unpositioned")
        value = Info(sdk)
        ' No remote key is written here, so REMOTE_OFF is the value the meter reports by default.
        Check(value.Status = SKF_STATUS_DEVICE.IDLE_OUT_MEAS AndAlso value.Ring = SKF_STATUS_RING.UNPOSITIONED AndAlso value.Remote = SKF_REMOTE.REMOTE_OFF,
              "out of range, unpositioned, remote off")
        sdk.SK_Disconnect()
    End Sub

    Private Sub RemoteModeTests()
        Dim sdk As SDK = Connected()
        ' AndAlso short-circuits, so Info is read only when the mode change returned SUCCESS.
        Check(sdk.SK_SetRemoteMode(SKF_REMOTE.REMOTE_ON) = SKF_STATUS_COM.SUCCESS AndAlso Info(sdk).Remote = SKF_REMOTE.REMOTE_ON, "remote on")
        Check(sdk.SK_SetRemoteMode(SKF_REMOTE.REMOTE_OFF) = SKF_STATUS_COM.SUCCESS AndAlso Info(sdk).Remote = SKF_REMOTE.REMOTE_OFF, "remote off")
        sdk.SK_Disconnect()
    End Sub

    Private Sub ConfigurationTests()
        Dim written As New SKS_MEAS_CONFIG()
        written.MeasuringMode = SKF_MEASURING_MODE.CORD_FLASH
        written.FieldOfView = SKF_FIELD_OF_VIEW._10DEG
        written.ExposureTime = SKF_EXPOSURE_TIME._1SEC
        written.ShutterSpeed = SKF_SHUTTER_SPEED._1_4SEC
        written.MeasuringMethod = SKF_MEASURING_METHOD.CONTINUOUS_MODE
        ' The same configuration is written at both firmware levels; only at 25 does
        ' CONTINUOUS_MODE come back, while 24 reads SINGLE_MODE and the other four fields still
        ' round trip.
        For Each firmware As String In {"25", "24"}
            Dim sdk As SDK = Connected("firmware=" & firmware)
            Check(sdk.SK_SetMeasConfig(written) = SKF_STATUS_COM.SUCCESS, "the configuration is written at firmware " & firmware)
            Dim read As New SKS_MEAS_CONFIG()
            Check(sdk.SK_GetMeasConfig(read) = SKF_STATUS_COM.SUCCESS, "the configuration is read at firmware " & firmware)
            Check(read.MeasuringMode = written.MeasuringMode AndAlso read.FieldOfView = written.FieldOfView AndAlso
                  read.ExposureTime = written.ExposureTime AndAlso read.ShutterSpeed = written.ShutterSpeed, "mode, field, exposure and shutter round trip")
            Check(read.MeasuringMethod = If(firmware = "25", SKF_MEASURING_METHOD.CONTINUOUS_MODE, SKF_MEASURING_METHOD.SINGLE_MODE),
                  "the method round trips only with the firmware-25 SC step")
            sdk.SK_Disconnect()
        Next
    End Sub

    Private Sub MeasurementTests()
        ' Expected values traced from these keys: z = 1 - 0.3127 - 0.3290 = 0.3583; 2000 lx /
        ' 10.764 is 185.8 fc, shown as 186; u' = 4x / (-2x + 12y + 3) = 1.2508 / 6.3226 = 0.1978;
        ' Duv 0.2 is past 0.1, so Over; Ra and R15 (the fifteenth ri value, 84) gain one decimal.
        Dim sdk As SDK = Connected("x=0.3127", "y=0.3290", "lux=2000", "cct=6504", "duv=0.2", "ra=95", "ri=90,91,92,93,94,95,96,97,98,99,88,87,86,85,84", "measuring_ms=200")
        ' measuring_ms=200 keeps the meter busy long enough for the status read straight after
        ' SK_StartMeasuring to be BUSY_MEASURING.
        Check(sdk.SK_StartMeasuring() = SKF_STATUS_COM.SUCCESS AndAlso Info(sdk).Status = SKF_STATUS_DEVICE.BUSY_MEASURING, "the meter is busy measuring")
        Dim result As SKS_MEAS_RESULT = Measure(sdk)
        Check(result.ResultFlag = SKF_RESULT_VALUE.VALUE_ON, "a value is present")
        Check(result.CIE1931.x_Value = "0.3127" AndAlso result.CIE1931.y_Value = "0.3290" AndAlso result.CIE1931.z_Value = "0.3583", "x, y and z")
        Check(result.Illuminance.LUX = "2000" AndAlso result.Illuminance.FOOT_CANDLE = "186", "lux and foot-candles are rounded to three figures")
        Check(result.Tristimulus.Y_Value = "2000.0000" AndAlso result.CIE1976.ud_Value = "0.1978", "tristimulus and u'")
        Check(result.ColorTemperature.Tcp = "6504" AndAlso result.ColorTemperature.Delta_uv = "Over", "a Duv past 0.1 is Over")
        Check(result.ColorRenditionIndexes.Ra = "95.0" AndAlso result.ColorRenditionIndexes.Ri(14) = "84.0", "Ra and R15")
        ' Index 66 of the 1 nm spectrum is 446 nm when index 0 is 380 nm, the peak the saturated
        ' case below expects.
        Check(result.PeakWavelength = "446" AndAlso result.SpectralData_1nm(66) > result.SpectralData_1nm(0), "the peak of a 6504 K curve")
        sdk.SK_Disconnect()
    End Sub

    Private Sub LightLimitTests()
        ' Thresholds checked in order: below 1 lx everything is Under with a zero spectrum and no
        ' peak; 3 lx is readable but below 5, so colour values are Under; 250000 is past 200000
        ' and saturates the spectrum at 9999.9; a 1500 K CCT is Under and takes Duv and Ra with
        ' it.
        Dim sdk As SDK = Connected("lux=0.5", "measuring_ms=0")
        Dim under As SKS_MEAS_RESULT = Measure(sdk)
        Check(under.Illuminance.LUX = "Under" AndAlso under.SpectralData_1nm.All(Function(v) v = 0.0!) AndAlso under.PeakWavelength Is Nothing,
              "lux below 1 is Under with an empty spectrum")
        Meter("lux=3", "measuring_ms=0")
        Dim dim3 As SKS_MEAS_RESULT = Measure(sdk)
        Check(dim3.Illuminance.LUX = "3.0" AndAlso dim3.CIE1931.x_Value = "Under" AndAlso dim3.ColorRenditionIndexes.Ri(0) = "Under" AndAlso dim3.TM30.Rf = "Under",
              "readable lux below 5 marks the colour values Under")
        Meter("lux=250000", "measuring_ms=0")
        Dim over As SKS_MEAS_RESULT = Measure(sdk)
        Check(over.Illuminance.LUX = "Over" AndAlso over.SpectralData_5nm(40) = 9999.9! AndAlso over.PeakWavelength = "380" AndAlso over.TLCI.TLCI = "Over",
              "lux over 200000 is Over with a saturated spectrum")
        Meter("cct=1500", "measuring_ms=0")
        Dim warm As SKS_MEAS_RESULT = Measure(sdk)
        Check(warm.ColorTemperature.Tcp = "Under" AndAlso warm.ColorTemperature.Delta_uv = "Under" AndAlso warm.ColorRenditionIndexes.Ra = "Under",
              "Duv and Ra follow a CCT that is Under")
        sdk.SK_Disconnect()
    End Sub

    Private Sub ExtendedResultTests()
        ' 18000 K is within the 20000 K TM-30 limit, yet TLCI reads Over; ssi2 is not written and
        ' reads ---. At 25000 K TM-30 is Over and its hue bins stay zero while SSI is still read.
        Dim sdk As SDK = Connected("cct=18000", "measuring_ms=0", "ssi1=55", "tlmf=12")
        Dim cool As SKS_MEAS_RESULT = Measure(sdk)
        Check(cool.TM30.Rf = "96" AndAlso cool.SSI.SSIt = "74" AndAlso cool.SSI.SSI1 = "55" AndAlso cool.SSI.SSI2 = "---" AndAlso
              cool.TLCI.TLCI = "Over" AndAlso cool.TLCI.TLMF = "12", "at 18000 K TM-30 and SSI are read, TLCI is Over")
        Check(cool.TM30.HueBins(3).Test_X <> 0.0! AndAlso cool.TM30.HueBins(3).Refer_Y <> 0.0!, "the hue bins are read")
        Meter("cct=25000", "measuring_ms=0")
        Dim blue As SKS_MEAS_RESULT = Measure(sdk)
        Check(blue.TM30.Rf = "Over" AndAlso blue.TM30.HueBins(3).Test_X = 0.0! AndAlso blue.SSI.SSId = "89", "past 20000 K TM-30 is Over, SSI still read")
        sdk.SK_Disconnect()
        ' A new connection at firmware 24: the extended blocks read N/A while the base colour
        ' values are still filled.
        sdk = Connected("firmware=24", "measuring_ms=0")
        Dim old As SKS_MEAS_RESULT = Measure(sdk)
        Check(old.TM30.Rf = "N/A" AndAlso old.SSI.SSIt = "N/A" AndAlso old.TLCI.TLMF = "N/A" AndAlso old.CIE1931.x_Value = "0.3127",
              "firmware 24 has no extended results")
        sdk.SK_Disconnect()
    End Sub

    Private Sub StopAndDisconnectTests()
        ' measuring_ms=5000 leaves the measurement running when SK_StopStandby is called, whose
        ' check expects IDLE at once; the start call's status is not checked.
        Dim sdk As SDK = Connected("measuring_ms=5000")
        sdk.SK_StartMeasuring()
        Check(sdk.SK_StopStandby() = SKF_STATUS_COM.SUCCESS AndAlso Info(sdk).Status = SKF_STATUS_DEVICE.IDLE, "stop standby ends the wait")
        Check(sdk.SK_Disconnect() = SKF_STATUS_COM.SUCCESS, "disconnect closes the device")
        ' Any code other than SUCCESS passes, since the check asserts only that the closed device
        ' refuses.
        Check(sdk.SK_GetDeviceInfo(New SKS_DEVICE_INFO()) <> SKF_STATUS_COM.SUCCESS, "no command reaches a closed device")
    End Sub

End Module
