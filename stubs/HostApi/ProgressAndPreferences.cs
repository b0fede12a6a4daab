// Stand-in for the host's progress meter (Autodesk.AutoCAD.Runtime) and its user preferences
// (Application.Preferences): called members only.
using System;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>The host's status-bar meter; the stand-in has no status bar, so it only counts.</summary>
    public class ProgressMeter : IDisposable
    {
        private int limit = 100, position;

        public void Start(string displayString) { position = 0; }
        public void SetLimit(int max) { limit = Math.Max(1, max); }
        public void MeterProgress() { position = Math.Min(limit, position + 1); }
        public void Stop() { position = 0; }
        public void Dispose() { }
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static partial class Application
    {
        /// <summary>The user's options; the host program sets the QNEW template from --qnew.</summary>
        public static Preferences Preferences { get; } = new Preferences();
    }

    public class Preferences
    {
        public PreferencesFiles Files { get; } = new PreferencesFiles();
    }

    public class PreferencesFiles
    {
        /// <summary>The template that a new drawing starts from; empty when none is set.</summary>
        public string QNewTemplateFile { get; set; } = "";
    }
}
