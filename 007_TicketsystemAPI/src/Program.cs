using Microsoft.Extensions.Hosting;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.EventLog;

namespace TicketsystemAPI
{
    public class Program
    {
        /// <summary>
        /// Einstiegspunkt, erstellt einen Host-Builder
        /// </summary>
        /// <param name="args">Konfiguration des Programms</param>
        public static void Main(string[] args)
        {
            CreateHostBuilder(args).Build().Run();
        }

        /// <summary>
        /// Erstellt einen HostBuilder
        /// </summary>
        /// <param name="args">Konfiguration des Programms</param>
        /// <returns>HostBilder-Objekt</returns>
        public static IHostBuilder CreateHostBuilder(string[] args) =>
            Host.CreateDefaultBuilder(args)
                .UseContentRoot(AppContext.BaseDirectory)
                .ConfigureWebHostDefaults(webBuilder =>
                {
                    // Framework categories only log errors, so their routine output stays out of
                    // both console and event log; other categories keep the default levels.
                    // The event log is a Windows service and is only added there.
                    webBuilder.ConfigureLogging(l =>
                    {
                        l.AddFilter("System", LogLevel.Error)
                         .AddFilter("Microsoft", LogLevel.Error)
                         .AddConsole();
                        if (OperatingSystem.IsWindows()) l.AddEventLog();
                    });
                    // The web root is built from the executable's directory, like the content
                    // root, so front-end files resolve no matter which working directory the
                    // process starts in.
                    webBuilder.UseStartup<Startup>()
                        .UseWebRoot(Path.Combine(AppContext.BaseDirectory, "wwwroot"));
                    Console.WriteLine($"WebBuilder => {Path.Combine(AppContext.BaseDirectory, "wwwroot")}");
                });
    }
}
