/*
 * ASP.NET Core middleware that passes a request on to the rest of the pipeline only when its
 * remote IP is a loopback address or one of this machine's own addresses. Any other caller gets
 * status 400, and the pipeline stops there.
 */
using Microsoft.AspNetCore.Http;
using System.Net;
using System.Threading.Tasks;

namespace Models.Request
{
    public class CheckRequestHostIsMyself
    {
        private readonly RequestDelegate _next;

        public CheckRequestHostIsMyself(RequestDelegate next)
        {
            _next = next;
        }

        public async Task Invoke(HttpContext context)
        {
            // RemoteIpAddress can be null, for example on in-process connections; such a request
            // is not local and gets the 400.
            var ip = context.Connection.RemoteIpAddress?.ToString();
            if (!IsLocalIpAddress(ip))
            {
                context.Response.StatusCode = 400;
            }
            else
            {
                await _next.Invoke(context);
            }
        }

        private bool IsLocalIpAddress(string host)
        {
            try
            {
                // An IP literal comes back as that same address, so hostIPs normally holds just
                // the caller's address for the comparisons below.
                IPAddress[] hostIPs = Dns.GetHostAddresses(host);
                var localIPAddresses = Dns.GetHostAddresses(Dns.GetHostName());
                foreach (var hostIP in hostIPs)
                {
                    if (IPAddress.IsLoopback(hostIP)) return true;
                    foreach (var localIP in localIPAddresses)
                    {
                        if (hostIP.Equals(localIP)) return true;
                    }
                }
            }
            catch { }
            // Reached when no address matched or when a DNS lookup threw.
            return false;
        }
    }
}
