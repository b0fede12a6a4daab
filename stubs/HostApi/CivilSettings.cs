// Stand-in for the civil drawing settings (Autodesk.Civil.Settings): the layer that each civil
// object type is created on (its object default), kept per drawing by layer name. Called members only.
using System;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.Settings
{
    public enum SettingsObjectLayerType
    {
        Alignment, Corridor, FeatureLine, Junction, Parcel, Point, Profile, ProfileView, SampleLine, Surface
    }

    public class SettingsRoot
    {
        internal SettingsRoot(Database database) { DrawingSettings = new SettingsDrawing(database); }
        public SettingsDrawing DrawingSettings { get; }
    }

    public class SettingsDrawing
    {
        internal SettingsDrawing(Database database) { ObjectLayerSettings = new SettingsDrawingObjectLayers(database); }
        public SettingsDrawingObjectLayers ObjectLayerSettings { get; }
    }

    public class SettingsDrawingObjectLayers
    {
        private readonly Database database;
        internal SettingsDrawingObjectLayers(Database database) { this.database = database; }

        /// <summary>The setting of one object type; a type the drawing holds none for starts on layer "0".</summary>
        public SettingsObjectLayer GetObjectLayerSetting(SettingsObjectLayerType settingsType)
        {
            SettingsObjectLayer setting = database.ObjectsNotErased.OfType<SettingsObjectLayer>().FirstOrDefault(s => s.ObjectType == settingsType);
            if (setting == null) database.Add(setting = new SettingsObjectLayer { ObjectType = settingsType });
            return setting;
        }
    }

    /// <summary>Stand-in: a DBObject so that a drawing file can hold it.</summary>
    public class SettingsObjectLayer : DBObject
    {
        public SettingsObjectLayerType ObjectType { get; internal set; }
        public string LayerName { get; set; } = "0";

        /// <summary>The drawing's layer of that name; null while the layer is missing.</summary>
        public ObjectId LayerId
        {
            get
            {
                var layers = (LayerTable)Database.LayerTableId.GetObject(OpenMode.ForRead);
                return layers.Has(LayerName) ? layers[LayerName] : ObjectId.Null;
            }
        }
    }
}

namespace Autodesk.Civil.ApplicationServices
{
    public partial class CivilDocument
    {
        public Settings.SettingsRoot Settings => new Settings.SettingsRoot(Database);
        public DatabaseServices.Styles.StylesRoot Styles => new DatabaseServices.Styles.StylesRoot(Database);
    }
}
