/*
 * Two AutoCAD commands prompt for a file name and resolve it against the folder part of the
 * HELPPREFIX system variable. OpenDWGFromHelpDir appends ".dwg", opens the drawing and makes it
 * the active document. OpenVideoFromHelpDir uses the name as typed and passes the path to
 * Process.Start. Both first call IsInsideFolder to reject names that would leave the help folder,
 * and both print the same editor message on rejection or failure.
 */
using System;

using System.Diagnostics;


using Autodesk.AutoCAD.Runtime;

using Autodesk.AutoCAD.ApplicationServices;

using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput; //needed for editor getstring


namespace OpenDWGFromHelpDirCS
{
    public class OpenDWGFromHelpDirCSCommand : IExtensionApplication
    {
        //needed for loading and unloading of extension module
        public void Initialize() { }
        public void Terminate() { }

        // Checks that the resolved path lies within the given folder
        private static bool IsInsideFolder(string folder, string path)
        {
            // An empty folder is treated as the current directory. GetFullPath collapses ".."
            // segments, so for helpFolder "C:\Help\" and input "..\x", the path "C:\Help\..\x.dwg"
            // resolves to "C:\x.dwg" and fails the prefix test.
            string baseFull = System.IO.Path.GetFullPath(string.IsNullOrEmpty(folder) ? "." : folder);
            // The trailing separator keeps a sibling folder from passing: without it, "C:\Help"
            // would also be a prefix of "C:\HelpOther\x".
            if (!baseFull.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
                baseFull += System.IO.Path.DirectorySeparatorChar;
            string full = System.IO.Path.GetFullPath(path);
            // The comparison ignores case, matching how Windows paths are usually treated.
            return full.StartsWith(baseFull, StringComparison.OrdinalIgnoreCase);
        }

        [CommandMethod("OpenDWGFromHelpDir")]

        public void OpenDWGFromHelpDir()
        {
            // Request a file name

            PromptResult res = Application.DocumentManager.MdiActiveDocument.Editor.GetString("File name: ");
            string fname = res.StringResult;

            // An empty answer ends the command without doing anything.
            if (!fname.Equals(""))
            {
                // Get system variable helpprefix
                string helpFolder = Application.GetSystemVariable("HELPPREFIX").ToString();

                // Get path from helpprefix
                int LastBSlashIndex = helpFolder.LastIndexOf('\\');
                // This keeps everything up to and including the last backslash. With no backslash,
                // LastIndexOf gives -1 and Substring(0, 0) leaves an empty string.
                helpFolder = helpFolder.Substring(0, LastBSlashIndex + 1);

                // Create path of file
                string filepath = helpFolder + fname + ".dwg";

                // Open file
                try
                {
                    if (!IsInsideFolder(helpFolder, filepath))
                    {
                        Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage("Hiba: nem megfelelõ fájlnév vagy nem létezõ fájl!\n");
                        return;
                    }
                    // The second argument false opens the drawing for editing rather than
                    // read-only; the new document then becomes the active one.
                    Document doc = Application.DocumentManager.Open(filepath, false);
                    Application.DocumentManager.MdiActiveDocument = doc;
                }
                catch (System.Exception)
                {
                    // Any exception from opening, such as a missing file, is reported with the
                    // same message as a rejected name.
                    Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage("Hiba: nem megfelelõ fájlnév vagy nem létezõ fájl!\n");
                }
                
            }
            
        }
        
        /// <summary>
        /// Unlike the drawing command, this one is static and adds no extension, so the user must
        /// type the full file name, including its extension.
        /// </summary>
        [CommandMethod("OpenVideoFromHelpDir")]
        static public void OpenVideoFromHelpDir()
        {
            PromptResult res = Application.DocumentManager.MdiActiveDocument.Editor.GetString("File name: ");
            string fname = res.StringResult;

            if (!fname.Equals(""))
            {
                 // Get system variable helpprefix
                string helpFolder = Application.GetSystemVariable("HELPPREFIX").ToString();
                
                // Get path from helpprefix
                int LastBSlashIndex = helpFolder.LastIndexOf('\\');
                // The HELPPREFIX value is trimmed after its last backslash in the same way as in
                // OpenDWGFromHelpDir.
                helpFolder = helpFolder.Substring(0, LastBSlashIndex + 1);

                // Create path of file
                string filepath = helpFolder + fname;

                // Open file
                try
                {
                    if (!IsInsideFolder(helpFolder, filepath))
                    {
                        Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage("Hiba: nem megfelelõ fájlnév vagy nem létezõ fájl!\n");
                        return;
                    }
                    // The path check above runs first, so only files inside the help folder reach
                    // Process.Start.
                    System.Diagnostics.Process.Start(filepath);
                }
                catch (System.Exception)
                {
                    Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage("Hiba: nem megfelelõ fájlnév vagy nem létezõ fájl!\n");
                }
            }
        }

    }
}
