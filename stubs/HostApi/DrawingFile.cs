// Stand-in for the DWG/DWT format: the host stand-in's drawings are plain text files.
//
//   # a comment
//   Database | Measurement=Metric
//   LayerTableRecord | Handle=1F | Name=C-ROAD | Color=3
//   Line | Layer=C-ROAD
//
// Each line names a class of the host's API and sets its properties, separated by " | ".
// "Database" sets properties of the database itself. Handle is hexadecimal; a property
// holding an ObjectId names the handle of another object of the file; a list takes its
// items separated by ";"; other values are read by their type (numbers, true/false, enum
// names, points as "x,y,z"). Every object read joins its owner (a table record its table,
// an entity model space) once the whole file has been read.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;

namespace Autodesk.AutoCAD.DatabaseServices
{
    internal static class DrawingFile
    {
        private const BindingFlags Members = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;

        internal static void Read(Database db, string fileName)
        {
            // Not File.Exists: under Mono's MONO_IOMAP it refuses some paths (a drive letter) that reading takes.
            string[] lines;
            try { lines = File.ReadAllLines(fileName); }
            catch (Exception e) when (e is FileNotFoundException || e is DirectoryNotFoundException)
            {
                throw new Runtime.Exception(Runtime.ErrorStatus.FileNotFound, "File not found: " + fileName);
            }
            var records = new List<KeyValuePair<object, string[]>>();
            var later = new List<KeyValuePair<DBObject, string[]>>();
            foreach (string raw in lines)
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith("#")) continue;
                string[] fields = line.Split(new[] { " | " }, StringSplitOptions.None).Select(f => f.Trim()).ToArray();
                if (fields[0] == "Database") { records.Add(new KeyValuePair<object, string[]>(db, fields)); continue; }
                Type type = typeof(DrawingFile).Assembly.GetTypes().FirstOrDefault(t =>
                    (t.Name == fields[0] || t.FullName == fields[0]) && typeof(DBObject).IsAssignableFrom(t) && !t.IsAbstract);
                if (type == null) throw new InvalidDataException(fileName + ": unknown object '" + fields[0] + "'");
                var obj = (DBObject)Activator.CreateInstance(type, true);
                string handle = Value(fields, "Handle");
                if (handle != null) db.Add(obj, Handle.Parse(handle).Value);
                else later.Add(new KeyValuePair<DBObject, string[]>(obj, fields));
                records.Add(new KeyValuePair<object, string[]>(obj, fields));
            }
            foreach (var item in later) db.Add(item.Key);
            foreach (var record in records)
                foreach (string field in record.Value.Skip(1))
                {
                    int eq = field.IndexOf('=');
                    string name = field.Substring(0, eq), text = field.Substring(eq + 1);
                    if (name == "Handle") continue;
                    PropertyInfo property = Property(record.Key.GetType(), name)
                        ?? throw new InvalidDataException(fileName + ": " + record.Key.GetType().Name + " has no " + name);
                    property.SetValue(record.Key, Convert(db, text, property.PropertyType));
                }
            foreach (var record in records)
                if (record.Key is DBObject obj) obj.OnRead();
        }

        private static string Value(string[] fields, string name)
            => fields.Skip(1).Where(f => f.StartsWith(name + "=")).Select(f => f.Substring(name.Length + 1)).FirstOrDefault();

        private static PropertyInfo Property(Type type, string name)
        {
            for (; type != null; type = type.BaseType)
            {
                PropertyInfo p = type.GetProperty(name, Members | BindingFlags.DeclaredOnly);
                if (p != null && p.CanWrite) return p;
            }
            return null;
        }

        internal static object Convert(Database db, string text, Type type)
        {
            if (type == typeof(string)) return text;
            if (type == typeof(ObjectId))
                return text.Length == 0 ? ObjectId.Null : (db.Find(Handle.Parse(text).Value) ?? throw new InvalidDataException("No object with handle " + text)).ObjectId;
            if (type.IsEnum) return Enum.Parse(type, text, true);
            if (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(List<>))
            {
                var list = (IList)Activator.CreateInstance(type);
                foreach (string item in text.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
                    list.Add(Convert(db, item.Trim(), type.GetGenericArguments()[0]));
                return list;
            }
            MethodInfo parse = type.GetMethod("Parse", BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic, null, new[] { typeof(string) }, null);
            if (parse != null && !type.IsPrimitive) return parse.Invoke(null, new object[] { text });
            return System.Convert.ChangeType(text, type, CultureInfo.InvariantCulture);
        }
    }
}
