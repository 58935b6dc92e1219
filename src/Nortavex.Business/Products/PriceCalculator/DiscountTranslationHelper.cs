/*
 * Builds a discount line as percent plus caption. The caption is chosen by fallback: first the
 * discount caption in the requested language, then in the current user's language, then the
 * discount type caption in the requested language.
 */
using System;

namespace Nortavex.Business.Products.PriceCalculator
{
    public class DiscountTranslationHelper : IDiscountTranslationHelper
    {
        private int languageNumber;
        private int currentUserLanguageNumber;
        public DiscountTranslationHelper(int languageNumber, int currentUserLanguageNumber)
        {
            this.languageNumber = languageNumber;
            this.currentUserLanguageNumber = currentUserLanguageNumber;
        }
        public string Translate(DiscountData discount)
        {
            var text = discount.DiscountCaption.GetTranslation(languageNumber);

            if (text == "" && languageNumber != currentUserLanguageNumber) // languages may have different numbers in different databases!!
            {
                text = discount.DiscountCaption.GetTranslation(currentUserLanguageNumber);
            }

            if (text == "")
            {
                text = discount.DiscountTypeCaption.GetTranslation(languageNumber);
            }

            // Format 0.## drops trailing zeros, so 12.50 gives "12.5 % caption" and 10 gives "10 %
            // caption", each ending with a newline.
            return discount.DiscountPercent.ToString("0.##") + " % " + text + Environment.NewLine;
        }
    }
}
