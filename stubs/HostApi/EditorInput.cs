// Stand-in for the host's editor (Autodesk.AutoCAD.EditorInput): the command line. Prompts
// read the next line of the host's input; messages go to standard output.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { None = 5000, Modeless = 5027, Other = -5028, OK = 5100, Keyword = -5005, Cancel = -5002, Error = -5001 }

    public partial class Editor
    {
        /// <summary>Stand-in: where prompts read their answers (the host's standard input).</summary>
        public static TextReader Input { get; set; } = Console.In;

        private readonly Document document;

        internal Editor(Document document) { this.document = document; }

        public void WriteMessage(string message, params object[] parameter)
        {
            Console.Out.Write(parameter == null || parameter.Length == 0 ? message : string.Format(message, parameter));
            Console.Out.Flush();
        }

        /// <summary>Writes the prompt and reads the next input line; no line left cancels.</summary>
        internal string Prompt(string message)
        {
            WriteMessage(message);
            string line = Input.ReadLine();
            Console.Out.WriteLine(line ?? "");
            return line;
        }

        /// <summary>
        /// The end of input stands for Esc; the host's GetString stops at the first space unless
        /// spaces are allowed, while this returns the whole line.
        /// </summary>
        public PromptResult GetString(string message)
        {
            string line = Prompt(message);
            return line == null ? new PromptResult(PromptStatus.Cancel, "") : new PromptResult(PromptStatus.OK, line);
        }

        /// <summary>Every entity of the drawing's model space.</summary>
        public PromptSelectionResult SelectAll()
        {
            var ids = document.Database.ModelSpace.Cast<ObjectId>().ToList();
            return ids.Count == 0 ? new PromptSelectionResult(PromptStatus.Error, null)
                                  : new PromptSelectionResult(PromptStatus.OK, new SelectionSet(ids));
        }
    }

    public class PromptResult
    {
        internal PromptResult(PromptStatus status, string text) { Status = status; StringResult = text; }
        public PromptStatus Status { get; }
        public string StringResult { get; }
    }

    public class PromptSelectionResult
    {
        internal PromptSelectionResult(PromptStatus status, SelectionSet value) { Status = status; Value = value; }
        public PromptStatus Status { get; }
        public SelectionSet Value { get; }
    }

    public class SelectionSet : IEnumerable
    {
        private readonly List<ObjectId> ids;
        internal SelectionSet(IEnumerable<ObjectId> ids) { this.ids = ids.ToList(); }
        public int Count => ids.Count;
        public ObjectId[] GetObjectIds() => ids.ToArray();
        public IEnumerator GetEnumerator() => ids.Select(id => new SelectedObject(id)).GetEnumerator();
    }

    public class SelectedObject
    {
        internal SelectedObject(ObjectId id) { ObjectId = id; }
        public ObjectId ObjectId { get; }
    }
}
