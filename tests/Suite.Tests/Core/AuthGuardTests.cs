using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading.Tasks;
using GARTATRO.Common;
using Xunit;

namespace Suite.Tests.Core
{
    /// <summary>
    /// The suite's licence state is process-wide, so these tests share the "acad" collection with
    /// the command tests (whose vetoes read it) and never run beside them.
    /// </summary>
    [Collection("acad")]
    public class AuthGuardTests : IDisposable
    {
        public AuthGuardTests() => Reset();

        public void Dispose() => Reset();

        private static void Reset()
        {
            AuthGuard.ClearOfflineInfo();
            AuthService.IsAccountValid = false;
            AuthService.IsStandaloneValid = false;
            AuthService.CurrentUserName = "未登录";
        }

        private static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        /// <summary>
        /// Starts out/vendor/VendorServer.exe on a free loopback port, as its own process (as it runs
        /// beside the host), and waits for its first line.
        /// </summary>
        private static Process StartVendorServer(out string baseUrl)
        {
            string root = Path.GetDirectoryName(new Uri(typeof(AuthGuardTests).Assembly.CodeBase).LocalPath);
            while (!File.Exists(Path.Combine(root, "drabeTia.slnx"))) root = Path.GetDirectoryName(root);
            int port = FreePort();
            var server = Process.Start(new ProcessStartInfo("mono", $"\"{Path.Combine(root, "out", "vendor", "VendorServer.exe")}\" --port {port}")
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            });
            server.StandardOutput.ReadLine(); // "Vendor server stand-in on ..."
            baseUrl = "http://127.0.0.1:" + port + "/";
            return server;
        }

        [Fact]
        public async Task ForceCheckAsync_ServerRefuses_RevokesStoredSession()
        {
            string saved = Environment.GetEnvironmentVariable("VENDOR_SERVER_URL");
            using (Process server = StartVendorServer(out string baseUrl))
            {
                Environment.SetEnvironmentVariable("VENDOR_SERVER_URL", baseUrl);
                try
                {
                    AuthGuard.SaveOfflineInfo("tester", "session-token");
                    Assert.True(AuthGuard.CheckOfflineValid());
                    Assert.Equal("tester", AuthService.CurrentUserName);
                    Assert.True(AuthService.IsAccountValid);

                    await AuthGuard.ForceCheckAsync();

                    Assert.False(AuthService.IsAccountValid);
                    Assert.Equal("未登录", AuthService.CurrentUserName);
                    Assert.False(AuthService.IsAuthorized); // the stored session is gone too
                }
                finally
                {
                    Environment.SetEnvironmentVariable("VENDOR_SERVER_URL", saved);
                    server.Kill();
                }
            }
        }

        [Fact]
        public async Task ForceCheckAsync_ServerUnreachable_KeepsOfflineSession()
        {
            string saved = Environment.GetEnvironmentVariable("VENDOR_SERVER_URL");
            Environment.SetEnvironmentVariable("VENDOR_SERVER_URL", "http://127.0.0.1:" + FreePort() + "/");
            try
            {
                AuthGuard.SaveOfflineInfo("tester", "session-token");
                Assert.True(AuthGuard.CheckOfflineValid());

                await AuthGuard.ForceCheckAsync();

                Assert.True(AuthService.IsAccountValid);
                Assert.True(AuthGuard.CheckOfflineValid());
            }
            finally
            {
                Environment.SetEnvironmentVariable("VENDOR_SERVER_URL", saved);
            }
        }

        [Fact]
        public void Logout_AfterLogin_LeavesNoOfflineSession()
        {
            AuthService.LoginSuccess("tester", "pwd", "session-token", "2030-01-01");
            Assert.True(AuthService.IsAuthorized);

            AuthService.Logout();

            Assert.False(AuthGuard.CheckOfflineValid());
            Assert.False(AuthService.IsAuthorized);
        }

        [Fact]
        public void LayerConstants_EveryFieldIsItsOwnLayerName()
        {
            var names = typeof(LayerConstants).GetFields(BindingFlags.Public | BindingFlags.Static)
                .Select(f => (string)f.GetValue(null)).ToList();

            Assert.Equal(26, names.Count);
            Assert.All(names, n => Assert.False(string.IsNullOrWhiteSpace(n)));
            Assert.Equal(names.Count, names.Distinct(StringComparer.OrdinalIgnoreCase).Count());
        }
    }
}
