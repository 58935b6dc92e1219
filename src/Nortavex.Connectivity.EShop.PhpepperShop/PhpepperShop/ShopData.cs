/*
 * Ordered name-to-value row that writes itself as one semicolon-separated line of quoted values,
 * plus a matching header line built from the names. The order in which names are first added fixes
 * the column order of both lines. Values can be read and written by position or by name.
 */
namespace Nortavex.Connectivity.EShop.PhpepperShop
{
    #region Usings

    using System.Collections;
    using System.Collections.Specialized;
    using System.Text;

    #endregion

    public class ShopData : IShopData
    {
        #region Constants

        /// <summary>
        /// Escape and Quote are the same character, so a double quote inside a value is doubled:
        /// 12"5 is written as "12""5".
        /// </summary>
        private const char Escape = '\"';
        private const char Quote = '\"';
        private const char Separator = ';';

        #endregion

        public int ExpectedCount { get; private set; }

        /// <summary>
        /// Only the constructor sets this, and it sets true, so null values in this class are
        /// always written as an empty quoted pair.
        /// </summary>
        public bool QuoteEmptyValues { get; private set; }

        #region Fields

        private OrderedDictionary m_Values;

        #endregion

        #region Constructors

        public ShopData()
        {
            ExpectedCount = 10;
            QuoteEmptyValues = true;
            m_Values = new OrderedDictionary();
        }

        #endregion

        #region Properties

        /// <summary>
        /// Set or Get the data value by index
        /// </summary>
        public string this[int index]
        {
            get { return (string)m_Values[index]; }
            // Replaces only an existing entry; an index past the end makes OrderedDictionary throw
            // ArgumentOutOfRangeException.
            set { m_Values[index] = value; }
        }

        /// <summary>
        /// Set or Get the data value by the name
        /// </summary>
        public string this[string name]
        {
            // Reading an unknown name returns null instead of throwing. Setting an unknown name
            // appends a new column at the end.
            get { return (string)m_Values[name]; }
            set { m_Values[name] = value; }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Names are quoted but not escaped, and no line break is added. Keys Id and Name produce
        /// "Id";"Name".
        /// </summary>
        public void AppendHeader(StringBuilder sb)
        {
            var started = false;
            foreach (var key in m_Values)
            {
                if (started)
                {
                    sb.Append(Separator);
                }
                else
                {
                    started = true;
                }
                sb.Append(Quote).Append(((DictionaryEntry)key).Key).Append(Quote);
            }
        }

        /// <summary>
        /// Values A, null and x"y produce "A";"";"x""y". No line break is added, so the caller
        /// separates rows.
        /// </summary>
        public void Append(StringBuilder sb)
        {
            for (var i = 0; i < m_Values.Count; ++i)
            {
                if (i > 0)
                {
                    sb.Append(Separator);
                }
                var value = (string)m_Values[i];
                if (value != null)
                {
                    sb.Append(Quote).Append(value.Replace(Escape.ToString(), Escape + Escape.ToString())).Append(Quote);
                }
                else if (QuoteEmptyValues)
                {
                    sb.Append(Quote).Append(Quote);
                }
            }
        }

        public override string ToString()
        {
            // Builds only the value line; the header line is written separately by AppendHeader.
            var sb = new StringBuilder();
            Append(sb);
            return sb.ToString();
        }

        #endregion
    }
}
