// Stand-in for WMI (System.Management), whose Mono build only throws NotImplementedException.
// It answers the classes HIDxv2 asks for from this machine's own files; a property Linux has
// no source for is left out, as WMI leaves a property it can't fill.
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace System.Management
{
    public class ManagementClass
    {
        private readonly string _Path;

        public ManagementClass(string path)
        {
            _Path = path;
        }

        public ManagementObjectCollection GetInstances()
        {
            ManagementObjectCollection instances = new ManagementObjectCollection();
            switch (_Path)
            {
                case "Win32_Processor":
                    instances.Add(new ManagementObject("ProcessorId", ProcessorId()));
                    break;
                case "Win32_BaseBoard":
                    instances.Add(new ManagementObject("Product", Dmi("board_name"), "Manufacturer", Dmi("board_vendor"), "SerialNumber", Dmi("board_serial")));
                    break;
                case "Win32_BIOS":
                    instances.Add(new ManagementObject("Manufacturer", Dmi("bios_vendor"), "SMBIOSBIOSVersion", Dmi("bios_version"), "ReleaseDate", Dmi("bios_date")));
                    break;
                case "Win32_OperatingSystem":
                    instances.Add(new ManagementObject("SerialNumber", Read("/etc/machine-id")));
                    break;
                case "Win32_DiskDrive":
                case "Win32_PhysicalMedia":
                    // Disks are the block devices backed by a device; the device path stands for
                    // both DiskDrive.DeviceID and PhysicalMedia.Tag.
                    foreach (string disk in Directory.GetDirectories("/sys/block").Where(d => Directory.Exists(d + "/device")).OrderBy(d => d))
                    {
                        string deviceId = "/dev/" + Path.GetFileName(disk);
                        if (_Path == "Win32_DiskDrive")
                        {
                            string bus = Path.GetFullPath(disk + "/device/").Contains("/usb") ? "USB" : "SCSI";
                            instances.Add(new ManagementObject("DeviceID", deviceId, "InterfaceType", bus));
                        }
                        else
                            instances.Add(new ManagementObject("Tag", deviceId, "SerialNumber", Read(disk + "/serial") ?? Read(disk + "/device/serial")));
                    }
                    break;
                case "Win32_NetworkAdapterConfiguration":
                    foreach (string adapter in Directory.GetDirectories("/sys/class/net").Where(n => Path.GetFileName(n) != "lo").OrderBy(n => n))
                        instances.Add(new ManagementObject("IPEnabled", Read(adapter + "/operstate") == "up", "MacAddress", Read(adapter + "/address").ToUpperInvariant()));
                    break;
            }
            return instances;
        }

        /// <summary>
        /// The CPUID signature (stepping, model, family) of the first processor, as WMI's
        /// ProcessorId ends with it; null where /proc/cpuinfo gives no x86 family.
        /// </summary>
        private static string ProcessorId()
        {
            Dictionary<string, int> cpu = new Dictionary<string, int>();
            foreach (string line in File.ReadLines("/proc/cpuinfo").TakeWhile(l => l.Trim() != ""))
            {
                string[] parts = line.Split(':');
                int value;
                if (parts.Length == 2 && int.TryParse(parts[1].Trim(), out value))
                    cpu[parts[0].Trim()] = value;
            }
            if (!cpu.ContainsKey("cpu family"))
                return null;
            int family = cpu["cpu family"], model = cpu["model"];
            int signature = cpu["stepping"] | (model & 0xF) << 4 | Math.Min(family, 15) << 8 | (model >> 4) << 16 | Math.Max(family - 15, 0) << 20;
            return signature.ToString("X8");
        }

        private static string Dmi(string name)
        {
            return Read("/sys/class/dmi/id/" + name);
        }

        private static string Read(string file)
        {
            try
            {
                return File.ReadAllText(file).Trim();
            }
            catch (Exception)
            {
                return null;
            }
        }
    }

    public class ManagementObjectSearcher
    {
        private readonly string _ClassName;

        /// <summary>
        /// Takes queries of the form "SELECT * FROM class".
        /// </summary>
        public ManagementObjectSearcher(string query)
        {
            _ClassName = query.Substring(query.LastIndexOf(' ') + 1);
        }

        public ManagementObjectCollection Get()
        {
            return new ManagementClass(_ClassName).GetInstances();
        }
    }

    public class ManagementObjectCollection : List<ManagementObject>
    {
    }

    public class ManagementObject
    {
        public Dictionary<string, PropertyData> Properties { get; } = new Dictionary<string, PropertyData>();

        /// <summary>
        /// Takes name, value pairs; a null value leaves the property out.
        /// </summary>
        public ManagementObject(params object[] namesAndValues)
        {
            for (int i = 0; i < namesAndValues.Length; i += 2)
                if (namesAndValues[i + 1] != null)
                    Properties[(string)namesAndValues[i]] = new PropertyData(namesAndValues[i + 1]);
        }

        public object this[string propertyName]
        {
            get
            {
                PropertyData data;
                return Properties.TryGetValue(propertyName, out data) ? data.Value : null;
            }
        }
    }

    public class PropertyData
    {
        public PropertyData(object value)
        {
            Value = value;
        }

        public object Value { get; private set; }
    }
}
