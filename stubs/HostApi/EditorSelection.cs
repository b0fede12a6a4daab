// Stand-in for the host's object selection (Autodesk.AutoCAD.EditorInput): at the prompt the
// user names the picked objects by their handles, separated by spaces.
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.EditorInput
{
    public partial class Editor
    {
        /// <summary>No line or an empty one cancels; handles of no entity in model space are
        /// left out, and a selection left empty is an error.</summary>
        public PromptSelectionResult GetSelection()
        {
            string line = Prompt("Select objects (handles): ");
            if (string.IsNullOrWhiteSpace(line)) return new PromptSelectionResult(PromptStatus.Cancel, null);
            var modelSpace = document.Database.ModelSpace.Cast<ObjectId>().ToList();
            var ids = new List<ObjectId>();
            foreach (string word in line.Split(new[] { ' ', ',' }, System.StringSplitOptions.RemoveEmptyEntries))
                if (long.TryParse(word, NumberStyles.HexNumber, CultureInfo.InvariantCulture, out long handle))
                    ids.AddRange(modelSpace.Where(id => id.Handle.Value == handle && !ids.Contains(id)));
            return ids.Count == 0 ? new PromptSelectionResult(PromptStatus.Error, null)
                                  : new PromptSelectionResult(PromptStatus.OK, new SelectionSet(ids));
        }
    }
}
