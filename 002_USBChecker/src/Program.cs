using System;

namespace USB_Checker
{
    class Program
    {
        static void Main(string[] args)
        {
            CUsbChecker cUsbChecker = new CUsbChecker();
            int num = 0;
            // args[0] and args[1] are read with no length check; fewer than two arguments throws
            // before anything prints.
            if (cUsbChecker.FindVidPid(args[0], args[1]))
                num = 1;
            Console.WriteLine(num);
            // Exit code mirrors the printed value so scripts can branch without parsing output.
            Environment.ExitCode = num;
        }
    }
}
