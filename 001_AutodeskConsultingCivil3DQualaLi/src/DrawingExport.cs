using System.Collections.Generic;

namespace Autodesk.Consulting.Civil3D.QualaLin
{
    /// <summary>
    /// One drawing's export settings, kept as one entry of QualaLin.xml.
    /// </summary>
    public class DrawingExport
    {
        public string DrawingName { get; set; }
        public string CurrentCorridor { get; set; }
        public string CurrentSite { get; set; }
        public bool UseExistingAutoCADLayer { get; set; }
        public string AutoCADLayer { get; set; }
        public bool JoinAutoCADPolylines { get; set; }
        public bool SaveNewDrawing { get; set; }
        public string SaveNewDrawingName { get; set; }
        public bool Export2DDrawing { get; set; }
        public bool OpenDrawing { get; set; }
        public List<XMLCorridor> Corridors { get; set; }
        public List<XMLSite> Sites { get; set; }
    }

    /// <summary>
    /// The feature lines chosen for export from one corridor.
    /// </summary>
    public class XMLCorridor
    {
        public List<string> FeatureLine { get; set; }
    }

    /// <summary>
    /// The feature lines chosen for export from one site.
    /// </summary>
    public class XMLSite
    {
        public List<string> FeatureLine { get; set; }
    }
}
