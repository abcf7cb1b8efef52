/*
 * Runs two Settings panel commands through IExternalCommand.Execute with empty command data,
 * checking that the updater written to temp matches the build output and that the help page goes
 * to the system's page handler.
 */
using System;
using System.IO;
using System.Threading;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Revit.GARRILOR;
using Xunit;

namespace RibbonTests
{
    /// <summary>The Settings panel's commands that live in 2020Ribbon.dll, run as Revit runs a button's command.</summary>
    public class SettingsCommandTests
    {
        private static Result Run(IExternalCommand command)
        {
            // The message comes back by ref but goes unread; only the Result is checked.
            string message = "";
            return command.Execute(new ExternalCommandData(), ref message, new ElementSet());
        }

        [Fact]
        public void GetUpdatesWritesOutTheUpdaterAndStartsIt()
        {
            string updater = Path.Combine(Path.GetTempPath(), "2020RFToolsWebUpdtr.exe");
            // Deleted first, so the byte match proves this command wrote the updater.
            File.Delete(updater);
            Assert.Equal(Result.Succeeded, Run(new ManualUpdatesCheck()));
            Assert.Equal(File.ReadAllBytes("../../../../out/2020RFToolsWebUpdater.exe"), File.ReadAllBytes(updater));
        }

        [Fact]
        public void DocumentationHandsTheHelpPageToTheSystemsHandler()
        {
            // The system's handler for a page here is xdg-open: one on PATH records what it is handed.
            string handlerFolder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "handler")).FullName;
            string handled = Path.Combine(handlerFolder, "opened.txt");
            File.Delete(handled);
            // The script writes its first argument to opened.txt; putting its folder first on PATH
            // means it is found before any other xdg-open.
            File.WriteAllText(Path.Combine(handlerFolder, "xdg-open"), "#!/bin/sh\necho \"$1\" > '" + handled + "'\n");
            System.Diagnostics.Process.Start("chmod", "+x " + Path.Combine(handlerFolder, "xdg-open")).WaitForExit();
            Environment.SetEnvironmentVariable("PATH", handlerFolder + ":" + Environment.GetEnvironmentVariable("PATH"));

            Assert.Equal(Result.Succeeded, Run(new DocumentationOpen()));
            // The handler runs in another process, so this polls up to 50 times at 100 ms, about
            // five seconds, for its file.
            for (int wait = 0; wait < 50 && !File.Exists(handled); wait++) Thread.Sleep(100);
            string page = File.ReadAllText(handled).Trim();
            Assert.EndsWith("/Help/ContosoToolsForRevit2020Help.htm", page);
            // The page handed over must be an existing local file.
            Assert.True(File.Exists(page));
        }
    }
}
