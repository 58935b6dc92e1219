namespace Nortavex.Business.Preview
{
    /// <summary>
    /// Display formats of preview grid columns: the format type names the grid parses
    /// (DevExpress <c>FormatType</c>), the cache format of picture columns and the format strings
    /// of numbers (as the other previews write them: "n2" for prices and amounts).
    /// </summary>
    public static class DisplayFormat
    {
        public const string NumberFormat = "n0";
        public const string CurrencyFormat = "n2";

        public static class Types
        {
            public static class Info
            {
                public const string Numeric = "Numeric";

                /// <summary>
                /// The cell shows the picture of the referenced item (the list previewers of Nortavex.Previews).
                /// </summary>
                public const string PictureName = "picturename";
            }
        }
    }
}
