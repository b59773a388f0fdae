using System;
using System.Threading;

namespace tordeTec
{
    /// <summary>
    /// NorledexApi.exe: hosts the service as App.config sets it up, until the process is stopped.
    /// </summary>
    public static class Program
    {
        public static void Main()
        {
            using (var host = NorledexApi.CreateHost())
            {
                host.Open();
                Console.WriteLine("NorledexApi listening on " + host.BaseAddresses[0]);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
