/*
 * Saves two changed user settings, reloads them from storage and checks them, then resets all
 * settings to their defaults and saves again.
 */
using System;
using Xunit;

namespace DE.Tests
{
    public class SettingsTests
    {
        [Fact]
        public void OptionsSurviveSaveAndReload()
        {
            Properties.Settings settings = Properties.Settings.Default;
            settings.ClockDrift = true;
            settings.OutputFileBehavior = 2;
            settings.Save();
            try
            {
                settings.Reload();
                Assert.True(settings.ClockDrift);
                Assert.Equal(2, settings.OutputFileBehavior);
            }
            finally
            {
                // Runs even when an assertion fails, so the stored settings go back to their
                // defaults for later runs.
                settings.Reset();
                settings.Save();
            }
        }
    }
}
