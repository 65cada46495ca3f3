// Stand-in for System.Management (WMI): Mono's ManagementObjectSearcher.Get() throws
// NotImplementedException. Only the members the VelviDor TCP client calls are here, and only the
// class Win32_NetworkAdapterConfiguration with its IPAddress and MacAddress properties, answered
// from this machine's network interfaces (loopback left out, as Windows lists no adapter for it).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Net.NetworkInformation;
using System.Net.Sockets;

namespace System.Management
{
    public class ManagementObjectSearcher
    {
        private readonly string _query;

        public ManagementObjectSearcher(string queryString) => _query = queryString;

        public ManagementObjectCollection Get()
        {
            if (_query.IndexOf("Win32_NetworkAdapterConfiguration", StringComparison.OrdinalIgnoreCase) < 0)
                throw new ManagementException("Not found: " + _query);
            return new ManagementObjectCollection(NetworkInterface.GetAllNetworkInterfaces()
                .Where(n => n.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                .Select(n => new ManagementObject(n)).ToList());
        }
    }

    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> _objects;

        internal ManagementObjectCollection(List<ManagementObject> objects) => _objects = objects;

        public IEnumerator GetEnumerator() => _objects.GetEnumerator();
    }

    public class ManagementObject
    {
        private readonly NetworkInterface _adapter;

        internal ManagementObject(NetworkInterface adapter) => _adapter = adapter;

        /// <summary>IPAddress: IPv4 addresses first, then IPv6; MacAddress as 00:11:22:33:44:55.
        /// Null when the adapter has none, as WMI gives.</summary>
        public object this[string propertyName]
        {
            get
            {
                switch (propertyName.ToLowerInvariant())
                {
                    case "ipaddress":
                        var ip = _adapter.GetIPProperties().UnicastAddresses.Select(u => u.Address)
                            .OrderBy(a => a.AddressFamily == AddressFamily.InterNetwork ? 0 : 1)
                            .Select(a => a.ToString()).ToArray();
                        return ip.Length == 0 ? null : ip;
                    case "macaddress":
                        var mac = _adapter.GetPhysicalAddress().GetAddressBytes();
                        return mac.Length == 0 ? null : string.Join(":", mac.Select(b => b.ToString("X2")));
                    default:
                        throw new ManagementException("Not found: " + propertyName);
                }
            }
        }
    }

    public class ManagementException : Exception
    {
        public ManagementException(string message) : base(message) { }
    }
}
