/*
 * Read-only row contract: an untyped indexer by column name plus typed accessors, with
 * AsNullableDateTime beside AsDateTime for values that may be absent.
 */
using System;

namespace Nortavex.BW2Client.Extensions
{
    public interface ITableRow
    {
        object this[string columnName] { get; }

        long AsInt64(string columnName);

        int AsInt32(string columnName);

        bool AsBoolean(string columnName);

        string AsString(string columnName);

        DateTime AsDateTime(string columnName);

        DateTime? AsNullableDateTime(string columnName);

        decimal AsDecimal(string columnName);

        byte[] AsBinary(string columnName);
    }
}
