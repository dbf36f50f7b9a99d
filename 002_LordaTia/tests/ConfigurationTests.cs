/*
 * Checks that settings survive a round trip: values are set, written by Settings.SaveConfiguration
 * and SavePointMarkers, reset by InitSettings and read back by LoadConfiguration. It also checks
 * that IniFile writes, overwrites and reads keyed values. Both tests work in
 * Settings.ConfigFilePath, which the constructor requires to lie under TestEnv.Folder. The
 * round-trip test deletes that folder and resets the settings at its end, so later tests start
 * again from defaults.
 */
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using Microsoft.DirectX.Direct3D;
using LordaTia;
using Xunit;

namespace LordaTia.Tests
{
    public class ConfigurationTests
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so this check runs before every test in the
        /// class.
        /// </summary>
        public ConfigurationTests()
        {
            // Never the user's own settings.
            Assert.StartsWith(TestEnv.Folder, Settings.ConfigFilePath);
        }

        [Fact]
        public void SettingsSurviveSaveAndLoad()
        {
            Settings.InitSettings();
            Settings.DXFillMode = FillMode.WireFrame;
            Settings.FogColor = Color.FromArgb(10, 20, 30);
            Settings.FogStart = 12.5f;
            Settings.DXLightIntensity = 77;
            Settings.AutoSimplifyLayers = true;
            Settings.MovementVelocities[8] = 0.25f;
            Settings.Ramps.Add(new[] { Color.FromArgb(1, 2, 3), Color.FromArgb(4, 5, 6) });
            Settings.PointMarkers.Add(new Bitmap(8, 8));
            // Copied before the reset, so the later comparison holds the ramps as they were saved
            // rather than whatever list the reset and reload leave behind.
            List<Color[]> ramps = new List<Color[]>(Settings.Ramps);
            Settings.SaveConfiguration();
            Settings.SavePointMarkers();

            // Resetting before loading proves that the asserted values come from the saved file
            // and did not just stay in memory.
            Settings.InitSettings();
            Settings.LoadConfiguration();
            Assert.Equal(FillMode.WireFrame, Settings.DXFillMode);
            Assert.Equal(Color.FromArgb(10, 20, 30), Settings.FogColor);
            Assert.Equal(12.5f, Settings.FogStart);
            Assert.Equal(77, Settings.DXLightIntensity);
            Assert.True(Settings.AutoSimplifyLayers);
            Assert.Equal(0.25f, Settings.MovementVelocities[8]);
            Assert.Equal(ramps, Settings.Ramps);
            // After loading, a 32 by 32 marker is expected ahead of the 8 by 8 one added above.
            Assert.Equal(new[] { new Size(32, 32), new Size(8, 8) }, Settings.PointMarkers.ConvertAll(b => b.Size));
            // The ramp saved as it is matches the one a symbology keeps as its template.
            Assert.True(Toolbox.CompareArrays(ramps[0], Settings.Ramps[0]));

            // Removes the whole configuration folder and resets again, so no saved file or changed
            // value reaches the next test.
            Directory.Delete(Settings.ConfigFilePath, true);
            Settings.InitSettings();
        }

        [Fact]
        public void IniFileWritesAndReadsValues()
        {
            // The main form keeps its recent folders this way.
            File.Delete(Path.Combine(Settings.ConfigFilePath, "RecentFolders.ini"));
            // The path is built with a backslash, unlike the Path.Combine calls around it.
            IniFile ini = new IniFile(Settings.ConfigFilePath + "\\RecentFolders.ini");
            ini.IniWriteValue("general", "Projects", "/data/projects");
            ini.IniWriteValue("general", "Layers", "/data/layers");
            // Writing Projects a second time in the same section replaces the first value, as the
            // read below shows.
            ini.IniWriteValue("general", "Projects", "/data/other");
            Assert.Equal("/data/other", ini.IniReadValue("general", "Projects"));
            Assert.Equal("/data/layers", ini.IniReadValue("general", "Layers", "none"));
            // A missing key gives back the default passed in; a missing section read without a
            // default gives an empty string.
            Assert.Equal("none", ini.IniReadValue("general", "Markers", "none"));
            Assert.Equal("", ini.IniReadValue("recent", "Projects"));
            Assert.True(File.Exists(Path.Combine(Settings.ConfigFilePath, "RecentFolders.ini")));
        }
    }
}
