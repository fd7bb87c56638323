/*
 * Finds the spectrometer's USB device nodes through SetupAPI and Config Manager and reduces their
 * driver status to one C7000DeviceInspection. Inspect enumerates present USB devices, keeps those
 * whose instance ID begins with the hardware ID, reads each match's problem code, and classifies
 * it. When several devices match, a fixed priority picks the one to report. Failures return an
 * Unknown result instead of throwing, and the device-list handle is released on every exit.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace ElbeRa.C7000.Companion
{
    /// <summary>
    /// InstanceId and ProblemCode stay null for NotDetected and for the Unknown results built by
    /// Unknown(); ProblemCode is also null when a matched device's status could not be read.
    /// </summary>
    internal sealed class C7000DeviceInspection
    {
        public C7000UsbDriverState State { get; set; }
        public string InstanceId { get; set; }
        public int? ProblemCode { get; set; }
        public string Detail { get; set; }
    }

    internal sealed class WindowsC7000DeviceProbe : IC7000DeviceProbe
    {
        /// <summary>
        /// Matched as a prefix followed by a backslash, so an ID such as
        /// "USB\VID_0A41&amp;PID_70031\…" does not match.
        /// </summary>
        internal const string HardwareId = @"USB\VID_0A41&PID_7003";
        /// <summary>
        /// Combined, these flags list only present devices across every class, so the "USB"
        /// enumerator alone narrows the set.
        /// </summary>
        private const uint DigcfPresent = 0x00000002;
        private const uint DigcfAllClasses = 0x00000004;
        private const int ErrorNoMoreItems = 259;
        private const int CrSuccess = 0;
        private const int MissingDriverProblemCode = 28;

        /// <summary>
        /// Must mirror the native SP_DEVINFO_DATA layout; because IntPtr changes size between 32-
        /// and 64-bit processes, Size is computed with Marshal.SizeOf.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        private struct SpDevInfoData
        {
            public uint Size;
            public Guid ClassGuid;
            public uint DevInst;
            public IntPtr Reserved;
        }

        [DllImport("setupapi.dll", CharSet = CharSet.Auto, SetLastError = true)]
        private static extern IntPtr SetupDiGetClassDevs(IntPtr classGuid, string enumerator, IntPtr parentWindow, uint flags);

        [DllImport("setupapi.dll", SetLastError = true)]
        private static extern bool SetupDiEnumDeviceInfo(IntPtr deviceInfoSet, uint memberIndex, ref SpDevInfoData deviceInfoData);

        [DllImport("setupapi.dll", SetLastError = true)]
        private static extern bool SetupDiDestroyDeviceInfoList(IntPtr deviceInfoSet);

        [DllImport("cfgmgr32.dll", CharSet = CharSet.Auto)]
        private static extern int CM_Get_Device_ID(uint deviceInstance, StringBuilder buffer, int bufferLength, int flags);

        [DllImport("cfgmgr32.dll")]
        private static extern int CM_Get_DevNode_Status(out uint status, out uint problemNumber, uint deviceInstance, int flags);

        public C7000DeviceInspection Inspect()
        {
            IntPtr set = IntPtr.Zero;
            try
            {
                set = SetupDiGetClassDevs(IntPtr.Zero, "USB", IntPtr.Zero, DigcfPresent | DigcfAllClasses);
                // SetupDiGetClassDevs signals failure with -1 rather than zero.
                if (set == new IntPtr(-1)) return Unknown("Windows could not inspect the connected USB devices.");
                var candidates = new List<C7000DeviceInspection>();
                uint index = 0;
                while (true)
                {
                    // Size has to be set on every call, or the enumeration call rejects the
                    // structure.
                    var data = new SpDevInfoData { Size = (uint)Marshal.SizeOf(typeof(SpDevInfoData)) };
                    if (!SetupDiEnumDeviceInfo(set, index, ref data))
                    {
                        int error = Marshal.GetLastWin32Error();
                        // The loop's normal end is running out of items; any other error abandons
                        // the partial list.
                        if (error == ErrorNoMoreItems) break;
                        return Unknown("Windows stopped while inspecting connected USB devices (" + error + ").");
                    }
                    // If the device ID cannot be read, the device is skipped without recording it.
                    var id = new StringBuilder(512);
                    if (CM_Get_Device_ID(data.DevInst, id, id.Capacity, 0) == CrSuccess)
                    {
                        string instance = id.ToString();
                        if (instance.StartsWith(HardwareId + @"\", StringComparison.OrdinalIgnoreCase))
                        {
                            uint status, rawProblem;
                            // A device whose status can't be read is still recorded, as Unknown,
                            // so it counts as detected.
                            if (CM_Get_DevNode_Status(out status, out rawProblem, data.DevInst, 0) != CrSuccess)
                            {
                                candidates.Add(new C7000DeviceInspection { State = C7000UsbDriverState.Unknown, InstanceId = instance, Detail = "Windows detected the Torvonex USB device but did not expose its driver status." });
                            }
                            else
                            {
                                // Reinterprets the unsigned value bit for bit; problem 0 means no
                                // problem is reported.
                                int problem = unchecked((int)rawProblem);
                                if (problem == MissingDriverProblemCode)
                                    candidates.Add(new C7000DeviceInspection { State = C7000UsbDriverState.DriverMissing, InstanceId = instance, ProblemCode = problem, Detail = "Windows detected the C-7000 USB hardware, but no usable driver is installed (Device Manager code 28)." });
                                else if (problem == 0)
                                    candidates.Add(new C7000DeviceInspection { State = C7000UsbDriverState.DriverReady, InstanceId = instance, ProblemCode = 0, Detail = "Windows detects the Torvonex USB device and reports its driver ready." });
                                else
                                    candidates.Add(new C7000DeviceInspection { State = C7000UsbDriverState.DeviceProblem, InstanceId = instance, ProblemCode = problem, Detail = "Windows detects the Torvonex USB device, but Device Manager reports problem code " + problem + "." });
                            }
                        }
                    }
                    index++;
                }
                if (candidates.Count == 0)
                    return new C7000DeviceInspection { State = C7000UsbDriverState.NotDetected, Detail = "Windows does not currently detect connected Torvonex spectrometer USB hardware." };
                // The priority is DriverMissing, then DeviceProblem, then DriverReady, then the
                // first candidate, which can then only be Unknown. For example, one ready device
                // and one code-28 device give the code-28 result.
                C7000DeviceInspection missing = candidates.Find(value => value.State == C7000UsbDriverState.DriverMissing);
                if (missing != null) return missing;
                C7000DeviceInspection problemDevice = candidates.Find(value => value.State == C7000UsbDriverState.DeviceProblem);
                if (problemDevice != null) return problemDevice;
                return candidates.Find(value => value.State == C7000UsbDriverState.DriverReady) ?? candidates[0];
            }
            catch (Exception exception)
            {
                // Any exception, including a failed DLL load, becomes an Unknown result carrying
                // the exception message.
                return Unknown("Windows USB inspection failed: " + exception.Message);
            }
            finally
            {
                // Both zero (the call never ran) and -1 (failure) are skipped, so only a real list
                // handle is destroyed.
                if (set != IntPtr.Zero && set != new IntPtr(-1)) SetupDiDestroyDeviceInfoList(set);
            }
        }

        private static C7000DeviceInspection Unknown(string detail)
        {
            return new C7000DeviceInspection { State = C7000UsbDriverState.Unknown, Detail = detail };
        }
    }
}
