using System;

namespace USB_Checker
{
    class Program
    {
        static void Main(string[] args)
        {
            CUsbChecker cUsbChecker = new CUsbChecker();
            int found = 0;
            // With fewer than two arguments there is no VID and PID to look for, and 0 prints.
            if (args.Length > 1 && cUsbChecker.FindVidPid(args[0], args[1]))
                found = 1;
            Console.WriteLine(found);
            // Exit code mirrors the printed value so scripts can branch without parsing output.
            Environment.ExitCode = found;
        }
    }
}
