/*
 * Declares a relation-move handler: an applicability check by object guid, table and column, and a
 * move from an old id to a new id within a DBScript.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Browser.Database;
using Nortavex.ObjectModel;

namespace Nortavex.Business.Common
{
    public interface IMoveRelationHandler
    {
        bool IsApplicable(string businessObjectGuid, string tableName, string columnName);

        bool TryExecute(DBScript dbs, string guid, string tableName, string columnName, long newID, long oldId);
    }
}
