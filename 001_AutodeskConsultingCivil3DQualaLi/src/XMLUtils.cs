/*
 * Keeps a shared in-memory list of drawing export settings and writes it as XML to a file beside
 * the running assembly. It also has helpers that load an XML file, read or edit nodes by XPath and
 * save the file again. InitialiseObject puts a default entry for a document into the list.
 * UpdateXMLFileContents swaps in the entry whose DrawingName matches the document and writes out
 * the whole list. Because dwgs and dwg are static, every caller shares them.
 */
using AcApp = Autodesk.AutoCAD.ApplicationServices;
using System.Collections.Generic;
using System;
using System.IO;
using System.Xml;
using System.Xml.Serialization;
using WinForms = System.Windows.Forms;

using System.Reflection;

namespace Autodesk.Consulting.Civil3D.QualaLin
{
    // Collection of common utility methods and functions.

    public static class XMLUtils
    {
        /// <summary>
        /// Set once, when the class is first used, from the folder of the executing assembly.
        /// </summary>
        public static string xmlFile = XMLUtils.AssemblyDirectory + @"\QualaLin.xml";
        /// <summary>
        /// Entries are matched by their DrawingName, and UpdateXMLFileContents writes out every
        /// entry.
        /// </summary>
        public static List<DrawingExport> dwgs = new List<DrawingExport>();
        public static DrawingExport dwg = new DrawingExport();

        #region Retrieve from XML file / Select matching node

        #region Create XML Files and Nodes
        /// <summary>
        /// Replaces the shared dwg with default settings named after the document and appends it to
        /// dwgs. Entries already in dwgs that have the same name are left in place.
        /// </summary>
        internal static void InitialiseObject(AcApp.Document oDocument)
        {
            dwg = new DrawingExport();
            dwg.DrawingName = oDocument.Name;
            dwg.CurrentCorridor = "Test";
            dwg.CurrentSite = "Site1";
            dwg.UseExistingAutoCADLayer = false;
            dwg.AutoCADLayer = "0";
            dwg.JoinAutoCADPolylines = true;
            dwg.SaveNewDrawing = true;
            dwg.SaveNewDrawingName = "";
            dwg.Export2DDrawing = true;
            dwg.OpenDrawing = false;
            dwg.Corridors = new List<XMLCorridor>();
            dwg.Sites = new List<XMLSite>();

            foreach (XMLCorridor cor in dwg.Corridors)
            {
                if (cor.FeatureLine == null)
                {
                    cor.FeatureLine = new List<string>();
                }
            }

            foreach (XMLSite site in dwg.Sites)
            {
                if (site.FeatureLine == null)
                {
                    site.FeatureLine = new List<string>();
                }
            }

            dwgs.Add(dwg);
        }
        /// <summary>
        /// Writes a UTF-8 document holding only an empty root element named xmlRootNode, and only
        /// when no file exists yet, so an existing file keeps its content.
        /// </summary>
        internal static void CreateXMLFile(string xmlFile, string xmlRootNode)
        {
            if (!File.Exists(xmlFile))
            {
                XmlTextWriter xmlWriter = new XmlTextWriter(xmlFile, System.Text.Encoding.UTF8);
                xmlWriter.Formatting = System.Xml.Formatting.Indented;
                xmlWriter.WriteStartDocument();
                xmlWriter.WriteStartElement(xmlRootNode);
                xmlWriter.WriteEndElement();
                xmlWriter.WriteEndDocument();
                xmlWriter.Close();
            }
        }
        public static string AssemblyDirectory
        {
            get
            {
                // CodeBase is a URI, so its path is unescaped before the folder is taken, which
                // turns %20 back into a space.
                string codeBase = Assembly.GetExecutingAssembly().CodeBase;
                UriBuilder uri = new UriBuilder(codeBase);
                string path = Uri.UnescapeDataString(uri.Path);
                return System.IO.Path.GetDirectoryName(path);
            }
        }
        #endregion Create XML Files and Nodes

        #region Handle XML Files and Nodes
        /// <summary>
        /// The dwg argument is stored, not the shared field. After the first entry with this
        /// document's name is removed, dwg goes to the end of the list.
        /// </summary>
        public static void UpdateXMLFileContents(WinForms.ComboBox cmbCorridors, WinForms.ComboBox cmbSites, DrawingExport dwg, AcApp.Document oDocument)
        {
            var serializer = new XmlSerializer(typeof(List<DrawingExport>));

            string propertyName = "DrawingName";
            string value = oDocument.Name;

            // The property is looked up by reflection, so this string must match the property name
            // exactly.
            Delete_XMLNode(ref dwgs, propertyName, value);

            dwgs.Add(dwg);

            // Passing false overwrites the file, and the whole list of every drawing is written.
            StreamWriter sw = new StreamWriter(xmlFile, false);
            serializer.Serialize(sw, dwgs);
            sw.Close();

        }
        /// <summary>
        /// Appends an element holding the given text as the last child of the root element, then
        /// saves over the file.
        /// </summary>
        internal static void AddNodeToXMLFile(string xmlFile, string nodeRoot, string newNode, string newNodeValue)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.Load(xmlFile);

            XmlNode node = xDoc.CreateElement(newNode);
            node.InnerText = newNodeValue;

            xDoc.DocumentElement.AppendChild(node);

            xDoc.Save(xmlFile);

        }
        /// <summary>
        /// Among the nodes at the nodeRoot path, removes the first one whose child named node has
        /// text equal to nodeValue, using a case-sensitive comparison.
        /// </summary>
        internal static void RemoveNodeFromXMLFile(string xmlFile, string nodeRoot, string node, string nodeValue)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.Load(xmlFile);

            XmlNodeList xNodelst = xDoc.SelectNodes(nodeRoot);

            foreach (XmlNode xNode in xNodelst)
            {
                XmlNode xSubNodeIndex = xNode.SelectSingleNode(node);
                if (xSubNodeIndex.InnerText == nodeValue) // this LOOKS for the element you want to remove
                {
                    xNode.ParentNode.RemoveChild(xNode);
                    xDoc.Save(xmlFile);
                    break;
                }
                xDoc.Save(xmlFile);
            }

            xDoc.Save(xmlFile);
        }
        /// <summary>
        /// Removes every node that matches the path nodeRoot/node from its parent.
        /// </summary>
        internal static void RemoveNodeFromXMLFile(string xmlFile, string nodeRoot, string node)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.Load(xmlFile);

            XmlNodeList xNodelst = xDoc.SelectNodes(nodeRoot + "/" + node);

            foreach (XmlNode xNode in xNodelst)
            {
                xNode.ParentNode.RemoveChild(xNode);
                xDoc.Save(xmlFile);
            }

            xDoc.Save(xmlFile);
        }
        /// <summary>
        /// Builds the path as nodeRoot/node, so "Settings" and "Layer" give "Settings/Layer".
        /// Returns the text of the first match, or result when nothing matches.
        /// </summary>
        internal static string GetValueFromNode(string xmlFile, string nodeRoot, string node)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.Load(xmlFile);

            string result = "";

            XmlNodeList xNodelst = xDoc.SelectNodes(nodeRoot + "/" + node);

            foreach (XmlNode xNode in xNodelst)
            {
                return xNode.InnerText;
            }

            return result;
        }
        internal static void SubstituteAliasForModelName(string token)
        {
            XmlDocument xDoc = new XmlDocument();
            xDoc.Load(xmlFile);

            // Compares each TriModel's ModelName with the upper-cased token and stops at the first
            // match.
            XmlNodeList xNodelst = xDoc.SelectNodes("MXSubgradeModeller/TriModel");

            foreach (XmlNode xNode in xNodelst)
            {
                XmlNode xSubNodeModelName = xNode.SelectSingleNode("ModelName");
                if (xSubNodeModelName.InnerText == token.ToUpper())
                {
                    break;
                }
            }
        }
        /// <summary>
        /// Removes only the first match. Returning straight after Remove stops the foreach before
        /// it goes on over the list it just changed, which would otherwise throw
        /// InvalidOperationException.
        /// </summary>
        internal static void Delete_XMLNode(ref List<DrawingExport> dwgs, string propertyName, string value)
        {
            foreach (DrawingExport dwg in dwgs)
            {
                PropertyInfo oPropInfo = dwg.GetType().GetProperty(propertyName);
                // An unknown property name matches nothing. The value is cast to string and
                // compared with ==, which is ordinal and case-sensitive.
                if (oPropInfo != null && value == (string)oPropInfo.GetValue(dwg, null))
                {
                    dwgs.Remove(dwg);
                    return;
                }
            }
        }
        /// <summary>
        /// Uses the same match as Delete_XMLNode and returns the first matching entry itself, or
        /// null when none matches.
        /// </summary>
        internal static DrawingExport Select_XMLNode(ref List<DrawingExport> dwgs, string propertyName, string value)
        {
            foreach (DrawingExport dwg in dwgs)
            {
                PropertyInfo oPropInfo = dwg.GetType().GetProperty(propertyName);
                if (oPropInfo != null && value == (string)oPropInfo.GetValue(dwg, null))
                {
                    return dwg;
                }
            }
            return null;
        }
        #endregion #region Handle XML Files and Nodes

        #endregion #region Retrieve from XML file / Select matching node
    }
}
