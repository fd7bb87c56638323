/*
 * Declares the contracts the companion code depends on: a USB driver state enum, fixed version and
 * timing constants, and interfaces that separate device inspection, meter SDK calls and
 * elapsed-time measurement from their implementations. The SDK interface is disposable and exposes
 * a settable, nullable attempt number alongside its connect, remote-mode, configure, start and
 * result calls.
 */
using System;
using ElbeRa.C7000.Proof;

namespace ElbeRa.C7000.Companion
{
    internal enum C7000UsbDriverState
    {
        NotDetected,
        DriverReady,
        DriverMissing,
        DeviceProblem,
        Unknown
    }

    internal static class CompanionConstants
    {
        public const string AppVersion = "1.2.10-phase5";
        public const string ProtocolVersion = "1.0";
        /// <summary>
        /// A 20000 ms timeout at a 100 ms poll interval leaves room for 200 intervals.
        /// </summary>
        public const int MeasurementTimeoutMilliseconds = 20000;
        public const int PollIntervalMilliseconds = 100;
    }

    internal interface IC7000DeviceProbe
    {
        C7000DeviceInspection Inspect();
    }

    internal interface IMeterSdk : IDisposable
    {
        string SdkAssemblyVersion { get; }
        string SdkProcessorArchitecture { get; }
        int? CurrentAttemptNumber { get; set; }

        void Connect();
        void Disconnect();
        void SetRemoteMode(bool enabled);
        DeviceSnapshot GetDeviceInfo();
        MeasurementConfiguration ConfigureAmbientSingle();
        void StartMeasuring();
        CompleteMeasurement GetMeasuringResult();
    }

    internal interface IMeasurementClock
    {
        double ElapsedMilliseconds { get; }
        void Sleep(int milliseconds);
    }

    internal interface IMeasurementClockFactory
    {
        IMeasurementClock Start();
    }
}
