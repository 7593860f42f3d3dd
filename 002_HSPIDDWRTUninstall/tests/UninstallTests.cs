/*
 * Runs the built uninstaller under mono and checks its console output and what is left on disk.
 * Each test works in its own fresh temporary folder, so the tests share no files. RunUninstaller
 * answers both prompts and collects everything the program prints.
 */
using System;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace HSPI_DDWRT_Uninstall.Tests
{
    public class UninstallTests
    {
        // The folder the program works on, as a folder of that literal name in the current directory.
        const string HomeSeerFolder = "c:\\program files\\homeseer hs3\\";

        static string RunUninstaller(string workDir)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HSPI_DDWRT_Uninstall.exe");
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\"")
            {
                WorkingDirectory = workDir,
                UseShellExecute = false,
                RedirectStandardInput = true,
                RedirectStandardOutput = true
            };
            using (var p = Process.Start(psi))
            {
                // One line answers the start prompt and one the exit prompt. Both are written
                // before reading, because the program blocks on each ReadLine and ReadToEnd would
                // otherwise never return.
                p.StandardInput.WriteLine();
                p.StandardInput.WriteLine();
                string output = p.StandardOutput.ReadToEnd();
                Assert.True(p.WaitForExit(30000));
                return output;
            }
        }

        static string NewWorkDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "uninstall-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void DeletesThePlugInsFilesAndFoldersAndKeepsTheRest()
        {
            string work = NewWorkDir();
            // The HomeSeer path is joined below the work directory, so every file the test writes
            // stays inside the temporary folder.
            string hs = Path.Combine(work, HomeSeerFolder);
            Directory.CreateDirectory(Path.Combine(hs, "Config"));
            Directory.CreateDirectory(Path.Combine(hs, "html", "images", "HAI", "HAIold"));
            Directory.CreateDirectory(Path.Combine(hs, "Data", "HAI"));
            Directory.CreateDirectory(Path.Combine(hs, "html", "ui"));
            // Each of these starts with HAI, has an extension other than .exe or .gif and has no
            // ui in its path; hai.jpg goes only because its HAI folder is deleted.
            string[] removed = { "HAI.dll", "Config/HAI.ini", "HAI_Shared.dll" , "html/images/HAI/hai.jpg" };
            // Each kept name escapes one rule: HSPI_HAI.exe does not start with HAI, HAI.exe and
            // HAIlogo.gif have kept extensions, HAIpage.js sits under ui, and other.ini has no
            // HAI.
            string[] kept = { "HSPI_HAI.exe", "HAI.exe", "html/HAIlogo.gif", "html/ui/HAIpage.js", "Config/other.ini" };
            foreach (string f in removed) File.WriteAllText(Path.Combine(hs, f), "x");
            foreach (string f in kept) File.WriteAllText(Path.Combine(hs, f), "x");

            string output = RunUninstaller(work);

            Assert.Contains("Finished.", output);
            Assert.False(File.Exists(Path.Combine(hs, "HAI.dll")));
            Assert.False(File.Exists(Path.Combine(hs, "Config/HAI.ini")));
            Assert.False(File.Exists(Path.Combine(hs, "HAI_Shared.dll")));
            Assert.False(Directory.Exists(Path.Combine(hs, "html", "images", "HAI")));
            // A matching folder inside another one stops nothing.
            Assert.DoesNotContain("Could not find", output);
            Assert.False(Directory.Exists(Path.Combine(hs, "Data", "HAI")));
            foreach (string f in new[] { "HSPI_HAI.exe", "HAI.exe", "html/HAIlogo.gif", "html/ui/HAIpage.js", "Config/other.ini" })
                Assert.True(File.Exists(Path.Combine(hs, f)), f + " should stay");
            // Each matched path is echoed in brackets, so this shows HAI.dll was reached by the
            // file loop.
            Assert.Contains("HAI.dll]", output);
            Directory.Delete(work, true);
        }

        [Fact]
        public void AMissingHomeSeerFolderPrintsTheErrorAndStillFinishes()
        {
            string work = NewWorkDir();

            string output = RunUninstaller(work);

            // With no HomeSeer folder the search throws, Main prints its message, and the finally
            // block still prints the closing line.
            Assert.Contains("Could not find", output);
            Assert.Contains("Finished.", output);
            Directory.Delete(work, true);
        }
    }
}
