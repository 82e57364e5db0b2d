/*
 * xUnit makes one WebHost for the "web host" collection. The constructor waits for the lock,
 * starts the host and seeds the data, and Dispose later stops the host and releases the lock.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace PaySlipServices.Tests
{
    // Starts the web host with scripts/web-start.sh (database, password stand-in, nginx +
    // fastcgi-mono-server4), loads payslip-testdata.sql, and at the end stops the host (not the
    // database, which other test projects running alongside may still use). It holds the lock
    // .run/web-host.lock meanwhile, as tests/GeneralServiceBL.Tests does: one project at a time.
    public sealed class WebHost : IDisposable
    {
        public const string BaseUrl = "http://127.0.0.1:58080/";
        public static readonly string Root = FindRoot();
        readonly FileStream hostLock;

        public WebHost()
        {
            Directory.CreateDirectory(Path.Combine(Root, ".run"));
            // FileShare.ReadWrite lets every project open the file, so the exclusion between
            // projects comes only from the byte lock below.
            hostLock = new FileStream(Path.Combine(Root, ".run", "web-host.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
            while (true)
            {
                // Lock throws IOException while another process holds byte 0, and the loop retries
                // every half second with no time limit.
                try { hostLock.Lock(0, 1); break; }
                catch (IOException) { System.Threading.Thread.Sleep(500); }
            }
            Run("bash", "scripts/web-start.sh");
            string sql = Path.Combine(Root, "tests", "PaySlipServices.Tests", "payslip-testdata.sql");
            // ON_ERROR_STOP makes psql exit nonzero at the first failing statement, so Run throws
            // rather than letting tests run on partial data.
            Run("psql", "-v ON_ERROR_STOP=1 -q -h 127.0.0.1 -U ins -d conf -f \"" + sql + "\"");
        }

        public void Dispose()
        {
            // The finally block releases the lock even if the stop script fails, so waiting
            // projects can still go ahead.
            try { Run("bash", "scripts/web-stop.sh --host-only"); }
            finally { hostLock.Dispose(); }
        }

        static string FindRoot()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up from the test binary's directory to the first directory that holds
            // Backend.slnx.
            while (!File.Exists(Path.Combine(dir, "Backend.slnx")))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
            return dir;
        }

        static void Run(string file, string args)
        {
            var psi = new ProcessStartInfo(file, args)
            {
                WorkingDirectory = Root,
                UseShellExecute = false,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
            };
            psi.EnvironmentVariables["WEB_START_NO_BUILD"] = "1";
            // The database port comes from ORA_PG_PORT when it is set, and is 55432 otherwise.
            psi.EnvironmentVariables["PGPORT"] = Environment.GetEnvironmentVariable("ORA_PG_PORT") ?? "55432";
            psi.EnvironmentVariables["PGPASSWORD"] = "ins";
            using (var p = Process.Start(psi))
            {
                // Reading stderr asynchronously while stdout is read keeps a child that fills
                // either pipe from blocking forever.
                var stderr = p.StandardError.ReadToEndAsync();
                string stdout = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                // A nonzero exit throws with both outputs, which fails the fixture and with it
                // every test in the collection.
                if (p.ExitCode != 0)
                    throw new InvalidOperationException(file + " " + args + " failed (" + p.ExitCode + "):\n" + stdout + stderr.Result);
            }
        }
    }

    [CollectionDefinition("web host")]
    public class WebHostCollection : ICollectionFixture<WebHost> { }
}
