using System;
using OblaTec.BW2Browser;

namespace Nortavex.Controls.Gantt.Helpers
{
    /// <summary>
    ///     Translation helper class.
    /// </summary>
    public class TranslationHelper
    {
        private readonly Portal _portal;

        /// <summary>
        ///     Constructor of class <see cref="TranslationHelper"/>.
        /// </summary>
        /// <param name="portal">Instance of the portal.</param>
        public TranslationHelper(Portal portal)
        {
            _portal = portal;

            // Captions are looked up once, in the portal's current language, and do not follow
            // later language changes.
            Title = _portal.Translation.GetFieldCurrentCaption("Name");
            StartDate = _portal.Translation.GetFieldCurrentCaption("StartDate");
            EndDate = _portal.Translation.GetFieldCurrentCaption("EndDate");
        }

        /// <summary>
        ///     Headline.
        /// </summary>
        public String Title { get; private set; }

        /// <summary>
        ///     Start date.
        /// </summary>
        public String StartDate { get; private set; }

        /// <summary>
        ///     Date of expired.
        /// </summary>
        public String EndDate { get; private set; }
    }
}
