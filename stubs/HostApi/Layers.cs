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
    public enum ColorMethod { ByLayer = 192, ByBlock = 193, ByColor = 194, ByAci = 195 }

    /// <summary>An index colour (1-255) or a true colour.</summary>
    public sealed class Color
    {
        private Color(ColorMethod method, short index, byte red, byte green, byte blue)
        {
            ColorMethod = method; ColorIndex = index; Red = red; Green = green; Blue = blue;
        }

        public ColorMethod ColorMethod { get; }
        public short ColorIndex { get; }
        public byte Red { get; }
        public byte Green { get; }
        public byte Blue { get; }

        public static Color FromColorIndex(ColorMethod colorMethod, short colorIndex) => new Color(colorMethod, colorIndex, 0, 0, 0);
        public static Color FromRgb(byte red, byte green, byte blue) => new Color(ColorMethod.ByColor, -1, red, green, blue);

        public override string ToString() => ColorMethod == ColorMethod.ByColor ? Red + "," + Green + "," + Blue : ColorIndex.ToString();
        public override bool Equals(object obj) => obj is Color c && c.ToString() == ToString();
        public override int GetHashCode() => ToString().GetHashCode();

        /// <summary>Drawing file form: an index ("3") or red,green,blue ("255,128,0").</summary>
        internal static Color Parse(string text)
        {
            string[] v = text.Split(',');
            return v.Length == 3 ? FromRgb(byte.Parse(v[0]), byte.Parse(v[1]), byte.Parse(v[2]))
                                 : FromColorIndex(ColorMethod.ByAci, short.Parse(text));
        }
    }

    /// <summary>Alpha 255 is opaque, 0 fully transparent.</summary>
    public struct Transparency
    {
        public Transparency(byte alpha) { Alpha = alpha; IsByAlpha = true; }
        public byte Alpha { get; }
        public bool IsByAlpha { get; }
        public override string ToString() => Alpha.ToString();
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
        public new string Name
        {
            get => base.Name;
            set
            {
                if (Database != null && base.Name.Length > 0)
                    foreach (Entity entity in Database.Objects.OfType<Entity>().Where(e => string.Equals(e.Layer, base.Name, StringComparison.OrdinalIgnoreCase)))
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
        internal IEnumerable<DBObject> Objects => objects.Values.Where(o => !o.IsErased);

        /// <summary>Adds the named linetype from a linetype definition file of the host's
        /// support folder (Support beside the host program). Lines "*NAME,description" start a linetype.</summary>
        public void LoadLineTypeFile(string ltName, string filename)
        {
            string file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Support", filename);
            if (!File.Exists(file)) throw new Runtime.Exception(Runtime.ErrorStatus.FileNotFound, "File not found: " + filename);
            var table = (LinetypeTable)LinetypeTableId.GetObject(OpenMode.ForWrite);
            foreach (string line in File.ReadAllLines(file).Where(l => l.StartsWith("*")))
            {
                string[] head = line.Substring(1).Split(new[] { ',' }, 2);
                if (!string.Equals(head[0].Trim(), ltName, StringComparison.OrdinalIgnoreCase)) continue;
                if (table.Has(head[0].Trim())) throw new Runtime.Exception(Runtime.ErrorStatus.DuplicateRecordName);
                table.Add(new LinetypeTableRecord { Name = head[0].Trim(), AsciiDescription = head.Length > 1 ? head[1].Trim() : "" });
                return;
            }
            throw new Runtime.Exception(Runtime.ErrorStatus.KeyNotFound, "Linetype " + ltName + " not in " + filename);
        }
    }

    public partial class LinetypeTableRecord
    {
        public string AsciiDescription { get; set; } = "";
    }

    /// <summary>Plain entities of the sample drawings.</summary>
    public class Line : Entity { }

    public class Circle : Entity { }
}
