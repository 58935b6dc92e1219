using System;
using System.Collections.Generic;

namespace Nortavex.BW2Client.Extensions
{
    /// <summary>
    /// Provides a functionality to replace placeholder with data.
    /// </summary>
    /// <remarks>The sample how to replace placeholders: [Print:@{ApplicationData:UserName}]</remarks>
    public interface IPlaceholderService
    {
        /// <summary>
        /// Check if a string expression contains placeholder
        /// </summary>
        /// <param name="expression">Expression that has to be checked</param>
        /// <returns>True if contains placeholders, otherwise False</returns>
        bool ContainsPlaceholders(string expression);

        /// <summary>
        /// Initialize
        /// </summary>
        /// <param name="data">Dictionary with keys (key: placeholders, value: values)</param>
        /// <param name="formatProvider">Format provider for conversion to a string</param>
        void Init(IDictionary<string, object> data, IFormatProvider formatProvider);

        /// <summary>
        /// Initialize
        /// </summary>
        /// <param name="data">Dictionary with keys (key: placeholders, value: values)</param>
        /// <param name="formatProvider">Format provider for conversion to a string</param>
        /// <param name="keyNotFoundOption"></param>
        void Init(IDictionary<string, object> data, IFormatProvider formatProvider, PlaceholderReplacementKeyNotFoundOption keyNotFoundOption);

        /// <summary>
        /// Replace a placeholder with data to text.
        /// </summary>
        /// <param name="expression">Text with placehodler.</param>
        /// <returns>Text with real data.</returns>
        /// <exception cref="ApplicationException">If data type is not supported for conversion to a string</exception>
        /// <exception cref="InvalidOperationException">If init method wasn't called</exception>
        string ReplaceAsString(string expression);

        /// <summary>
        /// Replace a placeholder with data to decimal.
        /// </summary>
        /// <param name="expression">Text with placehodler.</param>
        /// <returns>Text with real data.</returns>
        /// <exception cref="ApplicationException">If data type is not supported for conversion to a string</exception>
        /// <exception cref="InvalidOperationException">If init method wasn't called</exception>
        decimal ReplaceAsDecimal(string expression);


        /// <summary>
        /// Replace a placeholder with data to DateTime.
        /// </summary>
        /// <param name="expression">Text with placehodler.</param>
        /// <returns>Text with real data.</returns>
        /// <exception cref="ApplicationException">If data type is not supported for conversion to a string</exception>
        /// <exception cref="InvalidOperationException">If init method wasn't called</exception>
        DateTime ReplaceAsDateTime(string expression);
    }

    /// <summary>
    /// Controls what happens when a placeholder key has no entry in the data passed to Init. It can
    /// raise an error, remove the placeholder, or leave it in the text.
    /// </summary>
    public enum PlaceholderReplacementKeyNotFoundOption
    {
        Error,
        RemovePlaceholder,
        KeepPlaceholder
    }
}
