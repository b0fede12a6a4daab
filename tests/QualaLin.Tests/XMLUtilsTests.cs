/*
 * Tests XMLUtils, which keeps the add-in's drawing settings both in one shared file (xmlFile) and
 * in the static dwgs list and current dwg entry. InitialiseObject creates a drawing's default
 * entry. UpdateXMLFileContents writes the list to the file, with the passed entry replacing the
 * stored one of the same drawing name. The node helpers edit any XML file by element path. The
 * constructor clears the list and deletes the shared file, so each test starts from nothing.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.Consulting.Civil3D.QualaLin;
using Xunit;

namespace QualaLin.Tests
{
    /// <summary>XMLUtils keeps one file and one list for the add-in, so these run one at a time.</summary>
    public class XMLUtilsTests
    {
        /// <summary>
        /// A scratch file with a random name, used by the tests of the node helpers.
        /// </summary>
        private readonly string file = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".xml");

        public XMLUtilsTests()
        {
            // xUnit makes a new instance for each test, but the statics carry over between tests,
            // so they are reset here.
            XMLUtils.dwgs = new List<DrawingExport>();
            if (File.Exists(XMLUtils.xmlFile)) File.Delete(XMLUtils.xmlFile);
        }

        /// <summary>
        /// Creates a document's default entry, changes its site and saves it, then returns the
        /// entry XMLUtils now holds as current.
        /// </summary>
        private static DrawingExport Saved(Document doc, string site)
        {
            XMLUtils.InitialiseObject(doc);
            XMLUtils.dwg.CurrentSite = site;
            XMLUtils.UpdateXMLFileContents(null, null, XMLUtils.dwg, doc);
            return XMLUtils.dwg;
        }

        [Fact]
        public void Saving_WritesEveryDrawing_AndReplacesTheSavedDrawingsEntry()
        {
            Document first = Application.DocumentManager.AddNew(), second = Application.DocumentManager.AddNew();
            XMLUtils.CreateXMLFile(XMLUtils.xmlFile, "ArrayOfDrawingExport");
            Saved(first, "A");
            Saved(second, "B");
            // A separate object with first's drawing name replaces first's stored entry, so the
            // file ends with one entry per drawing and first's site is now C.
            var again = new DrawingExport { DrawingName = first.Name, CurrentSite = "C" };
            XMLUtils.UpdateXMLFileContents(null, null, again, first);

            var entries = XDocument.Load(XMLUtils.xmlFile).Root.Elements("DrawingExport")
                .ToDictionary(e => e.Element("DrawingName").Value, e => e.Element("CurrentSite").Value);
            // Dictionary equality ignores order, so only the pairs of names and sites are
            // compared.
            Assert.Equal(new Dictionary<string, string> { [second.Name] = "B", [first.Name] = "C" }, entries);
        }

        [Fact]
        public void FirstSave_WithoutAFile_WritesThePassedSettingsInPlaceOfTheOlderEntry()
        {
            Document doc = Application.DocumentManager.AddNew();
            XMLUtils.dwgs.Add(new DrawingExport { DrawingName = doc.Name, CurrentSite = "old" });
            // With no file yet, saving still creates one, and the passed entry wins over the older
            // one in the list: there is a single entry, with site "new".
            XMLUtils.UpdateXMLFileContents(null, null, new DrawingExport { DrawingName = doc.Name, CurrentSite = "new" }, doc);
            XElement entry = Assert.Single(XDocument.Load(XMLUtils.xmlFile).Root.Elements("DrawingExport"));
            Assert.Equal("new", entry.Element("CurrentSite").Value);
        }

        [Fact]
        public void InitialiseObject_GivesTheDefaults_AndAppendsTheEntry()
        {
            Document doc = Application.DocumentManager.AddNew();
            XMLUtils.InitialiseObject(doc);
            DrawingExport d = XMLUtils.dwg;
            Assert.Same(d, Assert.Single(XMLUtils.dwgs));
            // The defaults, in order: corridor Test, site Site1, existing layer not used, layer 0,
            // polylines joined, new drawing saved under an empty name, 2D export on, drawing not
            // opened, and empty corridor and site lists.
            Assert.Equal(new object[] { doc.Name, "Test", "Site1", false, "0", true, true, "", true, false, 0, 0 },
                new object[] { d.DrawingName, d.CurrentCorridor, d.CurrentSite, d.UseExistingAutoCADLayer, d.AutoCADLayer,
                    d.JoinAutoCADPolylines, d.SaveNewDrawing, d.SaveNewDrawingName, d.Export2DDrawing, d.OpenDrawing, d.Corridors.Count, d.Sites.Count });
        }

        [Fact]
        public void CreateXMLFile_CreatesAMissingFileWithItsEmptyRoot_AndLeavesAnExistingOneAlone()
        {
            XMLUtils.CreateXMLFile(file, "Root");
            // A new file holds only the named root, as an empty element.
            Assert.Equal("<Root />", XDocument.Load(file).Root.ToString());
            File.WriteAllText(file, "<Other>kept</Other>");
            XMLUtils.CreateXMLFile(file, "Root");
            Assert.Equal("<Other>kept</Other>", File.ReadAllText(file));
        }

        [Fact]
        public void SelectAndDelete_ActOnTheFirstMatch_AndOnNoneWithoutAMatch()
        {
            var a = new DrawingExport { DrawingName = "x", CurrentSite = "1" };
            var b = new DrawingExport { DrawingName = "x", CurrentSite = "2" };
            var list = new List<DrawingExport> { a, b };
            // A match needs a property of that name holding that value, and the first match is
            // returned. An unknown value or property name gives null.
            Assert.Same(a, XMLUtils.Select_XMLNode(ref list, "DrawingName", "x"));
            Assert.Null(XMLUtils.Select_XMLNode(ref list, "DrawingName", "y"));
            Assert.Null(XMLUtils.Select_XMLNode(ref list, "NoSuchProperty", "x"));
            XMLUtils.Delete_XMLNode(ref list, "DrawingName", "y");
            Assert.Equal(2, list.Count);
            // Only the first match is deleted, so b remains.
            XMLUtils.Delete_XMLNode(ref list, "DrawingName", "x");
            Assert.Same(b, Assert.Single(list));
        }

        [Fact]
        public void Nodes_AreAdded_RemovedByValueOnce_RemovedByNameAll_AndReadFirst()
        {
            File.WriteAllText(file, "<R><E><K>a</K></E><E><K>a</K></E><E><K>b</K></E></R>");
            // Removing by value deletes only the first matching E element, leaving one a and the
            // b.
            XMLUtils.RemoveNodeFromXMLFile(file, "R/E", "K", "a");
            Assert.Equal(new[] { "a", "b" }, XDocument.Load(file).Root.Elements("E").Select(e => e.Value));

            // The first matching node's value is read, and a missing node gives an empty string.
            Assert.Equal("a", XMLUtils.GetValueFromNode(file, "R/E", "K"));
            Assert.Equal("", XMLUtils.GetValueFromNode(file, "R", "Missing"));

            XMLUtils.AddNodeToXMLFile(file, "R", "N", "1");
            XMLUtils.AddNodeToXMLFile(file, "R", "N", "2");
            Assert.Equal("1", XMLUtils.GetValueFromNode(file, "R", "N"));
            // Without a value, every N under R is removed, while the E elements stay.
            XMLUtils.RemoveNodeFromXMLFile(file, "R", "N");
            Assert.Equal("", XMLUtils.GetValueFromNode(file, "R", "N"));
            Assert.Equal(2, XDocument.Load(file).Root.Elements("E").Count());
        }
    }
}
