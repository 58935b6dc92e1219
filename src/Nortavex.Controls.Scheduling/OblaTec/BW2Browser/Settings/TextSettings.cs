/*
 * Loads translated text for the scheduling controls once and shares it through one instance.
 * Initialize needs a non-null container. It resolves ITranslationService from ContainerFactory and
 * looks up the keys "Minutes", "locked" and "BW2Notification". Instance throws
 * InvalidOperationException until Initialize has run.
 */
using System;
using Nortavex;

namespace OblaTec.BW2Browser.Settings
{
    public class TextSettings
    {
        private static TextSettings instance;

        private TextSettings()
        {
        }

        public static TextSettings Instance
        {
            get
            {
                if (instance == null)
                {
                    throw new InvalidOperationException("TextSettings not initialized");
                }

                return instance;
            }
        }

        public string TitleBW2Notification { get; private set; }
        public string ItemLocked { get; private set; }
        public string Minutes { get; private set; }

        public static void Initialize(
            Forms.ControlContainer container)
        {
            if (container == null)
            {
                throw new ArgumentNullException(nameof(container));
            }

            // Later calls keep the strings loaded by the first call.
            if (instance != null)
            {
                return;
            }

            // The lookups run only here, so each property keeps the translation returned at
            // initialization.
            var translationService = ContainerFactory.GetItem<ITranslationService>();
            instance = new TextSettings
            {
                Minutes = translationService.GetTranslationByKey("Minutes"),
                ItemLocked = translationService.GetTranslationByKey("locked"),
                TitleBW2Notification = translationService.GetTranslationByKey("BW2Notification"),
            };
        }
    }
}
