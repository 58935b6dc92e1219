/*
 * Holds one dictionary's raw .dic bytes (Dictionary) and .aff bytes (Grammar).
 */
namespace Nortavex.BW2Client.Extensions.SpellChecking;

public struct SpellCheckerDictionaryData
{
    public byte[] Dictionary { get; set; }

    public byte[] Grammar { get; set; }
}
