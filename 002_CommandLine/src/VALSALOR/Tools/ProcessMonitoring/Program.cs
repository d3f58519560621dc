/// <summary>
/// Entry point of ProcessMonitor; the work is done by VALSALOR.Tools.ProcessMonitoring.Main.
/// </summary>
static class Program
{
    static void Main(string[] args)
    {
        VALSALOR.Tools.ProcessMonitoring.Main.Run(args);
    }
}
