// Stand-in for the host's layer settings, colours, lineweights, linetype loading, drawing
// units and plain entities (Autodesk.AutoCAD.DatabaseServices, Autodesk.AutoCAD.Colors).
// Called members only.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Autodesk.AutoCAD.Colors
{
    public enum ColorMethod { ByLayer = 192, ByBlock = 193, ByAci = 195 }

    /// <summary>An index colour (1-255).</summary>
    public sealed class Color
    {
        private Color(ColorMethod method, short index) { ColorMethod = method; ColorIndex = index; }

        public ColorMethod ColorMethod { get; }
        public short ColorIndex { get; }

        public static Color FromColorIndex(ColorMethod colorMethod, short colorIndex) => new Color(colorMethod, colorIndex);

        /// <summary>Drawing file form: the index, e.g. "3".</summary>
        internal static Color Parse(string text) => FromColorIndex(ColorMethod.ByAci, short.Parse(text));
    }

    /// <summary>Alpha 255 is opaque, 0 fully transparent.</summary>
    public struct Transparency
    {
        public Transparency(byte alpha) { Alpha = alpha; }
        public byte Alpha { get; }
        internal static Transparency Parse(string text) => new Transparency(byte.Parse(text));
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    using Autodesk.AutoCAD.Colors;

    public enum LineWeight
    {
        ByLineWeightDefault = -3, ByBlock = -2, ByLayer = -1, LineWeight000 = 0, LineWeight005 = 5, LineWeight009 = 9,
        LineWeight013 = 13, LineWeight018 = 18, LineWeight025 = 25, LineWeight035 = 35, LineWeight050 = 50,
        LineWeight070 = 70, LineWeight100 = 100
    }

    public enum MeasurementValue { English = 0, Metric = 1 }

    public partial class LayerTableRecord
    {
        /// <summary>Stand-in: entities name their layer, so a rename carries them along, as the
        /// host's layer ids do.</summary>
        public override string Name
        {
            get => base.Name;
            set
            {
                if (Database != null && base.Name.Length > 0)
                    foreach (Entity entity in Database.ObjectsNotErased.OfType<Entity>().Where(e => string.Equals(e.Layer, base.Name, StringComparison.OrdinalIgnoreCase)))
                        entity.Layer = value;
                base.Name = value;
            }
        }

        public Color Color { get; set; } = Color.FromColorIndex(ColorMethod.ByAci, 7);
        public ObjectId LinetypeObjectId { get; set; }
        public LineWeight LineWeight { get; set; } = LineWeight.ByLineWeightDefault;
        public Transparency Transparency { get; set; } = new Transparency(255);
        public bool IsPlottable { get; set; } = true;
        public bool IsFrozen { get; set; }
        public bool IsOff { get; set; }
        public bool IsLocked { get; set; }
        /// <summary>False: the layer is frozen in new viewports.</summary>
        public bool ViewportVisibilityDefault { get; set; } = true;
    }

    public partial class Database
    {
        public MeasurementValue Measurement { get; set; } = MeasurementValue.English;

        /// <summary>Stand-in: every object of the database that is not erased.</summary>
        internal IEnumerable<DBObject> ObjectsNotErased => objects.Values.Where(o => !o.IsErased);

        /// <summary>Adds the named linetype from a linetype definition file of the host's
        /// support folder (Support beside the host program), where "*NAME,description" starts one.</summary>
        public void LoadLineTypeFile(string ltName, string filename)
        {
            string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Support", filename);
            if (!File.Exists(file)) throw new Runtime.Exception(Runtime.ErrorStatus.FileNotFound, "File not found: " + filename);
            var table = (LinetypeTable)LinetypeTableId.GetObject(OpenMode.ForWrite);
            string name = File.ReadAllLines(file).Where(l => l.StartsWith("*")).Select(l => l.Substring(1).Split(',')[0].Trim())
                .FirstOrDefault(n => string.Equals(n, ltName, StringComparison.OrdinalIgnoreCase));
            if (name != null) { table.Add(new LinetypeTableRecord { Name = name }); return; }
            throw new Runtime.Exception(Runtime.ErrorStatus.KeyNotFound, "Linetype " + ltName + " not in " + filename);
        }
    }

    /// <summary>Plain entities of the sample drawings.</summary>
    public class Line : Entity { }

    public class Circle : Entity { }
}
