// Example of the library: saves the settings of two drawings, saves one again with a change,
// then prints QualaLin.xml, which holds one entry for each drawing.
using System;
using System.IO;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Consulting.Civil3D.QualaLin;

public static class Program
{
    public static void Main()
    {
        Document first = Application.DocumentManager.AddNew();
        Document second = Application.DocumentManager.AddNew();
        XMLUtils.CreateXMLFile(XMLUtils.xmlFile, "ArrayOfDrawingExport");
        foreach (Document doc in new[] { first, second })
        {
            XMLUtils.InitialiseObject(doc);
            XMLUtils.UpdateXMLFileContents(null, null, XMLUtils.dwg, doc);
        }
        DrawingExport changed = XMLUtils.Select_XMLNode(ref XMLUtils.dwgs, "DrawingName", first.Name);
        changed.CurrentSite = "Site2";
        XMLUtils.UpdateXMLFileContents(null, null, changed, first);
        Console.WriteLine(File.ReadAllText(XMLUtils.xmlFile));
    }
}
