// Stand-in for the civil application services (Autodesk.Civil.ApplicationServices): one civil
// document per drawing database. Called members only.
using System.Runtime.CompilerServices;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.ApplicationServices
{
    public static partial class CivilApplication
    {
        /// <summary>The civil document of the host's active drawing.</summary>
        public static CivilDocument ActiveDocument
            => CivilDocument.GetCivilDocument(AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database);
    }

    public partial class CivilDocument
    {
        private static readonly ConditionalWeakTable<Database, CivilDocument> documents = new ConditionalWeakTable<Database, CivilDocument>();

        private CivilDocument(Database database) { Database = database; }

        /// <summary>Stand-in: the drawing database that this civil document belongs to.</summary>
        internal Database Database { get; }

        public static CivilDocument GetCivilDocument(Database database) => documents.GetValue(database, db => new CivilDocument(db));
    }
}
