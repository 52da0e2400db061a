/*
 * Lists the USB devices now attached through the Windows SetupAPI and checks whether any device
 * instance ID contains a given vendor and product ID pair. GetUsbDevices opens a device
 * information set and walks it by index. GetDeviceInstanceId turns each entry into an instance ID
 * string, which is wrapped in a SpecialObject. FindVidPid searches the resulting list. Progress
 * and errors are sent through the ReportMessage event rather than thrown, so a failed enumeration
 * returns an empty or partial list.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;
using RENTADEX.Avatar.Shared.Utility;
using System.ComponentModel;


namespace USB_Checker
{
    public class CUsbChecker
    {
        public event EventHandler<CMessageArgs>? ReportMessage;
        /// <summary>
        /// Caps the enumeration: indices 0 through 100 are tried, so at most 101 devices are listed
        /// even if the end-of-list error never arrives.
        /// </summary>
        const int MAX_DEVICES = 100;

        void DisplayMessage(string message)
        {
            ReportMessage?.Invoke(this, new CMessageArgs(message));
        }

        public bool FindVidPid(string vid, string pid)
        {
            bool rc=false;
            // Builds a case-sensitive substring pattern. For example, vid "046D" and pid "C52B"
            // give "VID_046D&PID_C52B", so the hex digits must match the letter case used in the
            // instance IDs.
            string search = "VID_" + vid + '&' + "PID_" + pid;
            List<SpecialObject> usbDevices = GetUsbDevices();
            foreach(SpecialObject device in usbDevices)
            {
                if(device.VIDPID.Contains(search))
                {
                    rc = true;
                    break;
                }
            }
            return rc;
        }

        public List<SpecialObject> GetUsbDevices()
        {
            DisplayMessage($"GetUsbDevices() enter");
            List<SpecialObject> listUsbDevices = new List<SpecialObject>();
            Guid GUID_DEVINTERFACE_USB_DEVICE = new Guid("a5dcbf10-6530-11d2-901f-00c04fb951ed");
            string? enumerator = null;
            // DIGCF_DEVICEINTERFACE makes the GUID an interface class rather than a setup class,
            // and DIGCF_PRESENT limits the set to devices that are currently attached.
            int flags = SetupApi.DIGCF_DEVICEINTERFACE | SetupApi.DIGCF_PRESENT;
            IntPtr deviceInfoSet = SetupApi.SetupDiGetClassDevs(ref GUID_DEVINTERFACE_USB_DEVICE, enumerator, 0, flags);
            if (deviceInfoSet == IntPtr.Zero)
            {
                DisplayMessage("Failed to get usb device information ");
            }
            else
            {
                bool atEnd = false;
                int deviceIndex = 0;
                SetupApi.SP_DEVINFO_DATA deviceInfoData = new SetupApi.SP_DEVINFO_DATA();
                // Errors other than the end marker only move on to the next index, so the
                // MAX_DEVICES bound is what guarantees this loop ends.
                do
                {
                    // The size must be reset before every call because SetupAPI checks cbSize; it
                    // is the struct's size in this process, 28 bytes in 32-bit and 32 in 64-bit.
                    deviceInfoData.cbSize = Marshal.SizeOf(deviceInfoData);
                    deviceInfoData.classGuid = Guid.Empty;
                    deviceInfoData.devInst = 0;
                    deviceInfoData.reserved = IntPtr.Zero;
                    if (!SetupApi.SetupDiEnumDeviceInfo(deviceInfoSet, deviceIndex, ref deviceInfoData))
                    {
                        int lastError = Marshal.GetLastWin32Error();
                        DisplayMessage($"GetUsbDevices():SetupDiEnumDeviceInfo - Last Error = {new Win32Exception(lastError)}");
                        // Only ERROR_NO_MORE_ITEMS ends the loop; other failures are reported and
                        // the next index is tried.
                        if (lastError == (int)SetupApi.ERROR_NO_MORE_ITEMS)
                        {
                            atEnd = true;
                        }
                    }
                    else // Enum has returned a devInfo
                    {
                        string id = GetDeviceInstanceId(deviceInfoSet, deviceInfoData);
                        DisplayMessage($"Found id: {id}");
                        listUsbDevices.Add(new SpecialObject(id));
                    }

                    ++deviceIndex;
                } while (!atEnd && deviceIndex <= MAX_DEVICES);

                // The set is released only when it was opened; the ID strings already copied into
                // the list stay valid.
                SetupApi.SetupDiDestroyDeviceInfoList(deviceInfoSet);
            }
            DisplayMessage($"GetUsbDevices() exit");
            return listUsbDevices;
        }

        /// <summary>
        /// Uses the two-call SetupAPI pattern: a zero-length buffer first to learn RequiredSize,
        /// then a buffer of exactly that size; returns an empty string if the second call does not
        /// report success.
        /// </summary>
        private string GetDeviceInstanceId(IntPtr deviceInfoSet, SetupApi.SP_DEVINFO_DATA deviceInfoData)
        {
            string Id = string.Empty;
            StringBuilder Buffer = new StringBuilder(0);
            int RequiredSize = 0;
            int Size = 0;
            int Result = SetupApi.SetupDiGetDeviceInstanceId(deviceInfoSet, ref deviceInfoData, Buffer, Size, ref RequiredSize);
            Buffer = new StringBuilder(RequiredSize);
            Size = RequiredSize;
            Result = SetupApi.SetupDiGetDeviceInstanceId(deviceInfoSet, ref deviceInfoData, Buffer, Size, ref RequiredSize);
            if (Result == 1) // Success
            {
                Id = Buffer.ToString();
            }
            return Id;
        }

    }
}
