// Stand-in for WMI (System.Management), whose searcher throws NotImplementedException on Mono.
// AltaVex compiles against these types in place of the framework's System.Management, so its calls stay as written.
// Only the members AltaVex calls are here. The WQL queries are answered from this machine's own facts:
// /sys/block, /sys/class/dmi, /proc/cpuinfo, /etc/machine-id and the network interfaces.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Text.RegularExpressions;

namespace System.Management
{
    public class ManagementException : Exception
    {
        public ManagementException(string message) : base(message) { }
    }

    public class PropertyData
    {
        public string Name { get; internal set; }
        public object Value { get; internal set; }
    }

    public class ManagementObject
    {
        public List<PropertyData> Properties { get; } = new List<PropertyData>();

        public object this[string propertyName]
        {
            get
            {
                var p = Properties.FirstOrDefault(x => string.Equals(x.Name, propertyName, StringComparison.OrdinalIgnoreCase));
                if (p == null) throw new ManagementException("Not found");
                return p.Value;
            }
        }
    }

    public class ManagementObjectSearcher
    {
        readonly string scope, query;

        public ManagementObjectSearcher(string scope, string queryString)
        {
            this.scope = scope;
            query = queryString;
        }

        /// <summary>Runs "SELECT props|* FROM class [WHERE prop='value']" in root\CIMV2, as WMI does.</summary>
        public List<ManagementObject> Get()
        {
            // Only this exact namespace is accepted, in any letter case. WMI also takes the same
            // namespace written as \\.\root\cimv2, which throws here.
            if (!string.Equals(scope, @"root\CIMV2", StringComparison.OrdinalIgnoreCase))
                throw new ManagementException("Invalid namespace");
            // Only SELECT with a property list or *, FROM one class, and at most one WHERE
            // prop='value' is parsed. WMI's WQL also takes AND, OR, LIKE and unquoted numbers, all
            // of which give "Invalid query" here.
            var m = Regex.Match(query, @"^\s*SELECT\s+(.+?)\s+FROM\s+(\w+)(?:\s+WHERE\s+(\w+)\s*=\s*'([^']*)')?\s*$", RegexOptions.IgnoreCase);
            if (!m.Success) throw new ManagementException("Invalid query");
            Func<IEnumerable<Dictionary<string, object>>> rows;
            if (!Classes.TryGetValue(m.Groups[2].Value, out rows)) throw new ManagementException("Invalid class");
            var names = m.Groups[1].Value.Split(',').Select(s => s.Trim()).ToArray();
            var result = new List<ManagementObject>();
            foreach (var row in rows())
            {
                if (m.Groups[3].Success && !(row.ContainsKey(m.Groups[3].Value)
                    && string.Equals(Convert.ToString(row[m.Groups[3].Value]), m.Groups[4].Value, StringComparison.OrdinalIgnoreCase)))
                    continue;
                var obj = new ManagementObject();
                // Here * returns only the few properties each row in Classes has, whereas WMI
                // returns every property of the class.
                foreach (var name in names[0] == "*" ? row.Keys.ToArray() : names)
                {
                    if (!row.ContainsKey(name)) throw new ManagementException("Invalid query");
                    obj.Properties.Add(new PropertyData { Name = name, Value = row[name] });
                }
                result.Add(obj);
            }
            // The result is a List, where WMI's Get returns a ManagementObjectCollection.
            return result;
        }

        static readonly Dictionary<string, Func<IEnumerable<Dictionary<string, object>>>> Classes =
            new Dictionary<string, Func<IEnumerable<Dictionary<string, object>>>>(StringComparer.OrdinalIgnoreCase)
            {
                ["Win32_DiskDrive"] = DiskDrives,
                ["Win32_BIOS"] = () => new[] { Row("SerialNumber", Read("/sys/class/dmi/id/product_serial")) },
                ["Win32_Processor"] = Processors,
                ["Win32_OperatingSystem"] = () => new[] { Row("SerialNumber", Read("/etc/machine-id")) },
                ["Win32_NetworkAdapterConfiguration"] = NetworkAdapters,
            };

        static Dictionary<string, object> Row(params object[] pairs)
        {
            var row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < pairs.Length; i += 2) row[(string)pairs[i]] = pairs[i + 1];
            return row;
        }

        static string Read(string path)
        {
            try
            {
                string s = File.ReadAllText(path).Trim();
                return s.Length == 0 ? null : s;
            }
            catch (Exception) { return null; }
        }

        // Block devices backed by hardware; loop, zram and other virtual ones have no device entry.
        static IEnumerable<Dictionary<string, object>> DiskDrives()
        {
            foreach (var dir in Directory.GetDirectories("/sys/block").OrderBy(d => d, StringComparer.Ordinal))
            {
                if (!Directory.Exists(dir + "/device")) continue;
                string name = Path.GetFileName(dir);
                yield return Row("Caption", Read(dir + "/device/model") ?? name, "Name", "/dev/" + name,
                                 "SerialNumber", Read(dir + "/serial") ?? Read(dir + "/device/serial"));
            }
        }

        // One object a socket (physical id), as Windows lists CPU0, CPU1 ...
        static IEnumerable<Dictionary<string, object>> Processors()
        {
            var cpus = File.ReadAllText("/proc/cpuinfo").Split(new[] { "\n\n" }, StringSplitOptions.RemoveEmptyEntries)
                .Select(b => b.Split('\n').Select(l => l.Split(new[] { ':' }, 2)).Where(kv => kv.Length == 2)
                    .GroupBy(kv => kv[0].Trim()).ToDictionary(g => g.Key, g => g.First()[1].Trim()));
            foreach (var cpu in cpus.GroupBy(c => c.ContainsKey("physical id") ? c["physical id"] : "0").Select(g => g.First()))
                yield return Row("DeviceID", "CPU" + (cpu.ContainsKey("physical id") ? cpu["physical id"] : "0"), "ProcessorId", ProcessorId(cpu));
        }

        // CPUID leaf 1 as Windows shows it: EDX feature bits, then the EAX signature, in hex.
        static readonly string[] EdxFlags = { "fpu", "vme", "de", "pse", "tsc", "msr", "pae", "mce", "cx8", "apic", "", "sep",
            "mtrr", "pge", "mca", "cmov", "pat", "pse36", "pn", "clflush", "", "dts", "acpi", "mmx", "fxsr", "sse", "sse2", "ss",
            "ht", "tm", "ia64", "pbe" };

        static string ProcessorId(Dictionary<string, string> cpu)
        {
            string family, model, stepping, flags;
            if (!cpu.TryGetValue("cpu family", out family) || !cpu.TryGetValue("model", out model)
                || !cpu.TryGetValue("stepping", out stepping) || !cpu.TryGetValue("flags", out flags))
                return null;
            int f = int.Parse(family), m = int.Parse(model), s = int.Parse(stepping);
            uint eax = (uint)(s | (m & 0xF) << 4 | Math.Min(f, 0xF) << 8 | (m >> 4) << 16 | Math.Max(f - 0xF, 0) << 20);
            var set = new HashSet<string>(flags.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries));
            uint edx = 0;
            for (int i = 0; i < 32; i++) if (set.Contains(EdxFlags[i])) edx |= 1u << i;
            // WMI reads ProcessorId from the CPUID instruction. Here it is rebuilt from
            // /proc/cpuinfo, and it is null when family, model, stepping or flags is missing.
            return edx.ToString("X8") + eax.ToString("X8");
        }

        static IEnumerable<Dictionary<string, object>> NetworkAdapters()
        {
            foreach (var nic in NetworkInterface.GetAllNetworkInterfaces())
            {
                if (nic.NetworkInterfaceType == NetworkInterfaceType.Loopback) continue;
                var mac = nic.GetPhysicalAddress().GetAddressBytes();
                var ips = nic.GetIPProperties().UnicastAddresses.Select(a => a.Address.ToString()).ToArray();
                yield return Row("MACAddress", mac.Length == 0 ? null : string.Join(":", mac.Select(b => b.ToString("X2"))),
                                 "IPAddress", ips.Length == 0 ? null : ips);
            }
        }
    }
}
