using System;
using System.IO;
using System.Linq;
using System.Management;

namespace FenroNor.Swp
{
    public class HardwareIdUtils
    {
        /// <summary>
        /// Name of the pnp device id property for a disk drive.
        /// </summary>
        private const string PROPERTY_NAME_PNP_DEVICE_ID = "PNPDeviceId";

        /// <summary>
        /// Class name of disk drive informations.
        /// </summary>
        private const string WMI_CLASS_DISK_DRIVE = "Win32_DiskDrive";

        /// <summary>
        /// Generates an unique hardware-id based on the registered vendor id (used for physical drives)
        /// and the serial number of the hard disk drive where the windows system directory is installed.
        /// </summary>
        /// <returns>A unique hardware-id.</returns>
        /// <remarks>
        /// The hardware-id has the following format: '{vendorId}\{sysDiskDriveSerial}"
        /// </remarks>
        public static string GenerateHardwareId()
        {
            string hwVId = GetHardwareVendorId();
            string hwSSerial = GetSysDiskDriveSerial();

            // use only one identifier if both are equal
            bool areEqual = (hwVId == hwSSerial);
            string uniqueHardwareId = (areEqual) ? hwVId : String.Format("{0}\\{1}", hwVId, hwSSerial);

            return uniqueHardwareId;
        }

        public static bool AreHardwareIdsEqual(string hwdId1, string hwdId2)
        {
            bool isEqual;

            if (hwdId1 == hwdId2)
            {
                isEqual = true;
            }
            else
            {
                string[] idParts1 = hwdId1.Split('\\');
                string[] idParts2 = hwdId2.Split('\\');

                isEqual = false;

                // check if any part of id is equal
                foreach (string id1 in idParts1)
                {
                    foreach (string id2 in idParts2)
                    {
                        if (id1 == id2)
                        {
                            isEqual = true;
                            break;

                        }
                    }
                }
            }
            return isEqual;
        }

        /// <summary>
        /// Extracts the procuct id (serial number) from a PNP device id.
        /// </summary>
        /// <param name="pnpDeviceId">The PNP device id.</param>
        /// <returns>The extracted serial number of the hard disk.</returns>
        /// <remarks>
        /// The PNP device id is expected to have the following sub strings (separated by blackslashes)
        /// at index 1/2: Disk7&Ven_SEAGATE&Prod_ST3120026AS
        /// </remarks>
        private static string GetProductIdFromPnpDeviceId(string pnpDeviceId)
        {
            // split the pnp device id
            if (!String.IsNullOrEmpty(pnpDeviceId))
            {
                int pos = pnpDeviceId.LastIndexOf('\\');
                if (pos != -1)
                {
                    return pnpDeviceId.Substring(pos + 1);
                }
            }

            return String.Empty;
        }

        /// <summary>
        /// Generates the hardware (vendor) id by using WMI to fetch the pnp device id of the first disk drive.
        /// </summary>
        /// <returns>The unique hardware(vendor) id or null if retrieving fails.</returns>
        private static string GetHardwareVendorId()
        {
            try
            {
                SelectQuery query = new SelectQuery(WMI_CLASS_DISK_DRIVE);
                using (ManagementObjectSearcher searcher = new ManagementObjectSearcher(query))
                {
                    ManagementObjectCollection queryCollection = searcher.Get();
                    ManagementObjectCollection.ManagementObjectEnumerator enumerator = queryCollection.GetEnumerator();
                    if (enumerator.MoveNext())
                    {
                        object data = enumerator.Current.GetPropertyValue(PROPERTY_NAME_PNP_DEVICE_ID);
                        if (data != null)
                        {
                            return GetProductIdFromPnpDeviceId(data.ToString());
                        }
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }
            return null;
        }

        /// <summary>
        /// Crawls up the pnp devices that are connected to this disk drive in order
        /// to extract a physical serial number on the disk (not the physical driver!).
        /// </summary>
        /// <returns>The physical serial number of the disk the system directory is installed on.</returns>
        private static string GetSysDiskDriveSerial()
        {
            try
            {
                // get hdd letter of windows directory
                //Trimming the slashes is required, as the ASSOCIATORS OF clause doesn't accept slashes at all.
                string driveLetter = Path.GetPathRoot(Environment.SystemDirectory).TrimEnd('\\');
                String queryStr =
                    String.Format("ASSOCIATORS OF " +
                                "{{Win32_LogicalDisk.DeviceID='{0}'}} " +
                                "WHERE ResultClass=Win32_DiskPartition", driveLetter);
                
                //Get the partition
                using (var searcher = new ManagementObjectSearcher(queryStr))
                {
                    using (ManagementObjectCollection partCollection = searcher.Get())
                    {
                        foreach (ManagementObject partition in partCollection)
                        {
                            //Build the AssocQuery string
                            queryStr =
                             String.Format("ASSOCIATORS OF " +
                                           "{{Win32_DiskPartition.DeviceID='{0}'}} " +
                                           "WHERE ResultClass=Win32_DiskDrive", partition["DeviceID"]);


                            //Get the disk drive this partition is associated to.
                            using (var drivesQuery = new ManagementObjectSearcher(queryStr))
                            {
                                foreach (ManagementObject drive in drivesQuery.Get())
                                {
                                    string pnpDeviceId = drive["PNPDeviceId"].ToString();
                                    return GetProductIdFromPnpDeviceId(pnpDeviceId);
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }

            return null;
        }
    }
}
