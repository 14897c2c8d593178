/*
 * Tests version mapping, registry lookups and the most-recently-used project list against real
 * registry keys under the current user and a temporary profile file. Each test gets a fresh
 * instance with its own profile path. Dispose then removes the written version key, the
 * application's key and the file, so runs do not see each other's data.
 */
using System;
using System.Collections.Specialized;
using System.IO;
using Microsoft.Win32;
using Xunit;

namespace FenroNor.PlantToolsCommon.Tests
{
    public class AutoCadTests : IDisposable
    {
        const string AppName = "PlantToolsCommonMruTests";
        const string VersionKey = @"Software\Autodesk\AutoCAD\R23.1";
        readonly string m_profile = Path.Combine(Path.GetTempPath(), "ptc-profile-" + Guid.NewGuid().ToString("N") + ".xml");

        public void Dispose()
        {
            // Passing false keeps the delete from throwing when a test never created the key.
            Registry.CurrentUser.DeleteSubKeyTree(VersionKey, false);
            Registry.CurrentUser.DeleteSubKeyTree(@"Software\FenroNor\PlantTools\" + AppName, false);
            File.Delete(m_profile);
        }

        [Fact]
        public void VersionHelperMapsReleasesAndProjectVersions()
        {
            // A build number in the version does not stop the mapping.
            Assert.Equal(AutoCADVersion.v2017, AutoCADVersionHelper.GetVersionFromMajor(new Version(21, 0, 55)));
            Assert.Throws<NotSupportedException>(() => AutoCADVersionHelper.GetVersionFromMajor(new Version(16, 0)));
            Assert.Equal(AutoCADVersion.v2009, AutoCADVersionHelper.GetProjectVersion("1", null));
            // The same project version string maps to different releases depending on the second
            // argument.
            Assert.Equal(AutoCADVersion.v2019, AutoCADVersionHelper.GetProjectVersion("92", "1"));
            Assert.Equal(AutoCADVersion.v2020, AutoCADVersionHelper.GetProjectVersion("92", "2"));
            Assert.Throws<NotSupportedException>(() => AutoCADVersionHelper.GetProjectVersion("x", null));
            Assert.True(AutoCADVersionHelper.IsProjectVersionSupported(AutoCADVersion.v2020, "92"));
            Assert.False(AutoCADVersionHelper.IsProjectVersionSupported(AutoCADVersion.v2017, "92"));
            Assert.Equal("2016", AutoCADVersionHelper.GetAutoCADVersionDisplayName(AutoCADVersion.v2016));
        }

        [Fact]
        public void RegistryUtilFindsProfileKeysOfTheCurrentProduct()
        {
            // The expected local-machine path for v2017 PID with the third argument true. The next
            // line expects null for v2020 Plant3D before any keys exist.
            Assert.Equal(@"HKEY_LOCAL_MACHINE\SOFTWARE\Autodesk\AutoCAD\R21.0\ACAD-0016",
                AutoCADRegistryUtil.GetVersionRootKey(AutoCADVersion.v2017, PlantType.PID, true));
            Assert.Null(AutoCADRegistryUtil.GetVersionRootKey(AutoCADVersion.v2020, PlantType.Plant3D));

            string root = @"HKEY_CURRENT_USER\" + VersionKey;
            // CurVer names the product subkey, and the default value under Profiles names the
            // active profile. That profile's General subkey holds TemplatePath.
            Registry.SetValue(root, "CurVer", "ACAD-3017:407");
            Registry.SetValue(root + @"\ACAD-3017:407\Profiles", "", "<<Unnamed Profile>>");
            Registry.SetValue(root + @"\ACAD-3017:407\Profiles\<<Unnamed Profile>>\General", "TemplatePath", @"C:\Templates");
            Assert.Equal(root + @"\ACAD-3017:407", AutoCADRegistryUtil.GetVersionRootKey(AutoCADVersion.v2020, PlantType.Plant3D));
            Assert.Equal(@"C:\Templates", AutoCADRegistryUtil.GetTemplatePath(AutoCADVersion.v2020, PlantType.Plant3D));
            // No FixedProfile key was written in this test, so the storage lookup gives null.
            Assert.Null(AutoCADRegistryUtil.GetFixedProfileStorage(AutoCADVersion.v2020, PlantType.Plant3D));
        }

        [Fact]
        public void MruProjectsComeFromTheAppKeyOrTheAutoCadProfile()
        {
            // A minimal profile document whose MRULIST attributes carry the project paths in MRU1,
            // MRU2 order.
            File.WriteAllText(m_profile, "<AcadProfile><StorageRoot><AcApData><AdUiTools><ToolsInfo><Tool>" +
                "<MRULIST MRU1=\"C:\\P1\\Project.xml\" MRU2=\"C:\\P2\\Project.xml\" /></Tool></ToolsInfo></AdUiTools></AcApData></StorageRoot></AcadProfile>");
            string root = @"HKEY_CURRENT_USER\" + VersionKey;
            Registry.SetValue(root, "CurVer", "ACAD-3017:409");
            Registry.SetValue(root + @"\ACAD-3017:409\FixedProfile\General", "ProfileStorage", m_profile);

            StringCollection fromProfile = MruProjectUtil.MostRecentlyUsedProjects(AppName, AutoCADVersion.v2020);
            Assert.Equal(new[] { @"C:\P1\Project.xml", @"C:\P2\Project.xml" }, Array(fromProfile));

            // Once a list is saved under the application's key, the next read returns it instead
            // of the profile's list.
            MruProjectUtil.SaveMostRecentlyUsedProjects(AppName, AutoCADVersion.v2020, new StringCollection { @"C:\P3\Project.xml" });
            Assert.Equal(new[] { @"C:\P3\Project.xml" }, Array(MruProjectUtil.MostRecentlyUsedProjects(AppName, AutoCADVersion.v2020)));
        }

        /// <summary>
        /// Copies to an array so Assert.Equal compares the contents in order.
        /// </summary>
        static string[] Array(StringCollection collection)
        {
            string[] result = new string[collection.Count];
            collection.CopyTo(result, 0);
            return result;
        }
    }
}
