' Calls each public SK_ function of C7000.SDK once and prints what comes back. Off Windows it runs
' against the stand-in meter (stubs/SkCommIo.c); C7000_STANDIN_METER may name a meter file.
Module Example

    Sub Main()
        Dim sdk As New C7000.SDK()
        Dim connectResult As Long = sdk.SK_Connect()
        Console.WriteLine("SK_Connect: " & Status(connectResult))
        If connectResult <> C7000.SDK.SKF_STATUS_COM.SUCCESS Then Environment.Exit(1)

        Dim info As New C7000.SDK.SKS_DEVICE_INFO()
        ' The & operands are evaluated left to right, so the call runs and fills info before its
        ' Status, Ring and Remote fields are read for printing.
        Console.WriteLine("SK_GetDeviceInfo: " & Status(sdk.SK_GetDeviceInfo(info)) &
                          " status " & info.Status.ToString() & ", ring " & info.Ring.ToString() & ", remote " & info.Remote.ToString())
        Console.WriteLine("SK_SetRemoteMode: " & Status(sdk.SK_SetRemoteMode(C7000.SDK.SKF_REMOTE.REMOTE_ON)))

        ' ShutterSpeed is not set and keeps the structure's default value.
        Dim config As New C7000.SDK.SKS_MEAS_CONFIG()
        config.MeasuringMode = C7000.SDK.SKF_MEASURING_MODE.AMBIENT
        config.FieldOfView = C7000.SDK.SKF_FIELD_OF_VIEW._2DEG
        config.ExposureTime = C7000.SDK.SKF_EXPOSURE_TIME.AUTO
        config.MeasuringMethod = C7000.SDK.SKF_MEASURING_METHOD.SINGLE_MODE
        Console.WriteLine("SK_SetMeasConfig: " & Status(sdk.SK_SetMeasConfig(config)))
        ' A second, empty structure is read back so the printed values come from the meter rather
        ' than from config.
        Dim readBack As New C7000.SDK.SKS_MEAS_CONFIG()
        Console.WriteLine("SK_GetMeasConfig: " & Status(sdk.SK_GetMeasConfig(readBack)) &
                          " mode " & readBack.MeasuringMode.ToString() & ", field " & readBack.FieldOfView.ToString() &
                          ", exposure " & readBack.ExposureTime.ToString() & ", method " & readBack.MeasuringMethod.ToString())

        Console.WriteLine("SK_StartMeasuring: " & Status(sdk.SK_StartMeasuring()))
        ' Do...Loop While polls at least once after SK_StartMeasuring, every 100 ms, and stops on
        ' any status other than BUSY_MEASURING, errors included.
        Do
            Threading.Thread.Sleep(100)
            sdk.SK_GetDeviceInfo(info)
        Loop While info.Status = C7000.SDK.SKF_STATUS_DEVICE.BUSY_MEASURING

        ' The caller allocates every array the result holds.
        Dim result As New C7000.SDK.SKS_MEAS_RESULT()
        ' A Visual Basic array bound is its highest index, so COUNT - 1 gives COUNT elements.
        result.ColorRenditionIndexes.Ri = New String(C7000.SDK.SKF_CRI_COUNT - 1) {}
        result.TM30.HueBins = New C7000.SDK.SKS_TM30_HUE_BIN_VECTOR(C7000.SDK.SKF_TM30_BINS_COUNT - 1) {}
        result.SpectralData_1nm = New Single(C7000.SDK.SKF_WAVELENGTH_1NM_COUNT - 1) {}
        result.SpectralData_5nm = New Single(C7000.SDK.SKF_WAVELENGTH_5NM_COUNT - 1) {}
        Console.WriteLine("SK_GetMeasuringResult: " & Status(sdk.SK_GetMeasuringResult(result)))
        Console.WriteLine("  x " & result.CIE1931.x_Value & ", y " & result.CIE1931.y_Value & ", " & result.Illuminance.LUX & " lx, " &
                          result.ColorTemperature.Tcp & " K, Duv " & result.ColorTemperature.Delta_uv & ", Ra " & result.ColorRenditionIndexes.Ra &
                          ", peak " & result.PeakWavelength & " nm")
        Console.WriteLine("  TM-30 Rf " & result.TM30.Rf & ", Rg " & result.TM30.Rg & ", SSIt " & result.SSI.SSIt & ", SSId " & result.SSI.SSId &
                          ", TLCI " & result.TLCI.TLCI & ", TLMF " & result.TLCI.TLMF)

        Console.WriteLine("SK_StopStandby: " & Status(sdk.SK_StopStandby()))
        Console.WriteLine("SK_SetRemoteMode: " & Status(sdk.SK_SetRemoteMode(C7000.SDK.SKF_REMOTE.REMOTE_OFF)))
        Console.WriteLine("SK_Disconnect: " & Status(sdk.SK_Disconnect()))
    End Sub

    Private Function Status(code As Long) As String
        ' GetName returns Nothing for a code with no SKF_STATUS_COM member, and concatenating
        ' Nothing adds empty text, so such a status prints as a blank.
        Return [Enum].GetName(GetType(C7000.SDK.SKF_STATUS_COM), code)
    End Function

End Module
