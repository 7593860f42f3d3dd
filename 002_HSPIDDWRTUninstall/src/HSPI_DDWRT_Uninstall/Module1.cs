/*
 * Deletes a plug-in's leftover files and folders under a fixed HomeSeer folder, run from the
 * console. Main waits for return and runs Process, then prints any failure's message before its
 * closing prompt. Process deletes matching files first and then removes matching folders with
 * their contents.
 */
namespace HSPI_DDWRT_Uninstall
{
    [global::Microsoft.VisualBasic.CompilerServices.StandardModule()]
    internal sealed class Module1
    {

        [System.STAThreadAttribute()]
        public static void Main()
        {
            try
            {
                System.Console.WriteLine("HAI_Uninstall.  Press return to continue.  Ctrl-C to abort.");
                System.Console.ReadLine();
                Process();
            }
            catch (System.Exception ex)
            {
                System.Console.WriteLine(ex.Message);
            }

            finally
            {
                System.Console.WriteLine("Finished.  Press return to exit.");
                System.Console.ReadLine();
            }
        }

        public static void Process()
        {
            try
            {
                System.IO.DirectoryInfo d = new System.IO.DirectoryInfo("c:\\program files\\homeseer hs3\\");
                // Only names starting with HAI are found, in every subfolder, so HSPI_HAI.exe is
                // never picked up.
                System.IO.FileInfo[] Files = d.GetFiles("HAI*", System.IO.SearchOption.AllDirectories);
                string extensions = ".exe,.gif";

                foreach (System.IO.FileInfo file in Files)
                {
                    System.Console.WriteLine("[" + file.FullName + "]");
                    // A file is kept when its extension is exactly .exe or .gif, or when its full
                    // path contains ui anywhere; for example HAI.dll is deleted, while HAI.exe and
                    // html/ui/HAIpage.js stay.
                    if (System.Array.IndexOf(extensions.Split(','), file.Extension) < 0 & !file.FullName.Contains("ui")) file.Delete();
                }
                // Remove HAI directories.
                d = new System.IO.DirectoryInfo("c:\\program files\\homeseer hs3\\");
                System.IO.DirectoryInfo[] subdir = d.GetDirectories("*HAI*", System.IO.SearchOption.AllDirectories);
                foreach (System.IO.DirectoryInfo subd in subdir)
                {
                    System.Console.WriteLine("[" + subd.FullName + "]");
                    // A folder inside one deleted before it is gone already.
                    if (System.IO.Directory.Exists(subd.FullName)) subd.Delete(true);
                }
            }
            catch (System.Exception ex)
            {
                // Only the message is carried on for Main to print; a missing HomeSeer folder
                // fails at the file search, before anything is deleted.
                throw new System.Exception(ex.Message);
            }
        }
    }
}
