using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using USB_Checker;
using Xunit;

public class UsbCheckerTests
{
    // A device tree laid out as /sys/bus/usb/devices, read by the setupapi stand-in.
    static string DeviceTree()
    {
        string root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        foreach (var (name, vid, pid, serial) in new[] { ("1-1", "046d", "c52b", "5&1A2B"), ("usb1", "1d6b", "0002", null) })
        {
            Directory.CreateDirectory(Path.Combine(root, name));
            File.WriteAllText(Path.Combine(root, name, "idVendor"), vid + "\n");
            File.WriteAllText(Path.Combine(root, name, "idProduct"), pid + "\n");
            if (serial != null) File.WriteAllText(Path.Combine(root, name, "serial"), serial + "\n");
        }
        Environment.SetEnvironmentVariable("SETUPAPI_USB_ROOT", root);
        return root;
    }

    static (string, int) RunUsbChecker(string vid, string pid)
    {
        var start = new ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "USBChecker.exe"), vid + " " + pid) { UseShellExecute = false, RedirectStandardOutput = true };
        using (var process = Process.Start(start))
        {
            string output = process.StandardOutput.ReadToEnd().Trim();
            process.WaitForExit();
            return (output, process.ExitCode);
        }
    }

    [Fact]
    public void UsbCheckerFindsDeviceByVidAndPidCaseSensitively()
    {
        DeviceTree();
        Assert.Equal(("1", 1), RunUsbChecker("046D", "C52B"));
        Assert.Equal(("0", 0), RunUsbChecker("046d", "C52B"));
    }

    [Fact]
    public void GetUsbDevicesListsEachDeviceAndReportsIt()
    {
        string root = DeviceTree();
        var checker = new CUsbChecker();
        var messages = new List<string>();
        checker.ReportMessage += (sender, e) => messages.Add(e.Message);

        List<SpecialObject> devices = checker.GetUsbDevices();

        Assert.Equal(new[] { @"USB\VID_046D&PID_C52B\5&1A2B", @"USB\VID_1D6B&PID_0002\usb1" }, devices.ConvertAll(d => d.VIDPID));
        Assert.Equal("GetUsbDevices() enter", messages[0]);
        Assert.Equal(@"Found id: USB\VID_046D&PID_C52B\5&1A2B", messages[1]);
        Assert.Equal(@"Found id: USB\VID_1D6B&PID_0002\usb1", messages[2]);
        Assert.Equal("GetUsbDevices() exit", messages[messages.Count - 1]);
        Directory.Delete(root, true);
    }
}
