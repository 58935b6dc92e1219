/*
 * Distinct integer codes from 1 to 8 for construction project import formats; as const fields they
 * can serve directly as switch case labels.
 */
namespace Nortavex.Connectivity.DataImport
{
    public static class ConstructionProjectImportFormatType
    {
        public const int Migration = 0x1;
        public const int Infomanager = 0x2;
        public const int Baublatt = 0x3;
        public const int BIndexis = 0x4;
        public const int IBau = 0x5;
        public const int Olmero = 0x6;
        public const int BIndexisNew = 0x7;
        public const int OlmeroNew = 0x8;
    }
}
