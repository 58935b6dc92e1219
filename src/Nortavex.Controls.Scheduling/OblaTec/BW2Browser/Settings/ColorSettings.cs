/*
 * Holds the colors the scheduling controls use, as one shared instance. Initialize must run with a
 * non-null control container before Instance is read, because Instance throws
 * InvalidOperationException until then. Later Initialize calls return without changing anything.
 * Sizer, Inlay and the appointment default background come from the container's current style and
 * skin. The other colors are fixed RGB values.
 */
using System;

namespace OblaTec.BW2Browser.Settings
{
    public class ColorSettings
    {
        /// <summary>
        /// Null until Initialize runs. The private constructor means no other code can create an
        /// instance.
        /// </summary>
        private static ColorSettings instance;

        private ColorSettings()
        {
        }

        public static ColorSettings Instance
        {
            get
            {
                if (instance == null)
                {
                    throw new InvalidOperationException("ColorSettings not initialized");
                }

                return instance;
            }
        }

        public System.Drawing.Color BackColorDateNavigator { get; private set; }
        public System.Drawing.Color TodayInDateNavigator { get; private set; }
        public System.Drawing.Color TodayForeColorInDateNavigator { get; private set; }
        public System.Drawing.Color SelectedForeColorInDateNavigator { get; private set; }
        /// <summary>
        /// Unlike the other fixed colors, SelectedValue uses the four-argument FromArgb, so its
        /// first value, 255, is alpha and the color is fully opaque.
        /// </summary>
        public System.Drawing.Color SelectedValue { get; private set; }
        public System.Drawing.Color PreOrPostProcessingLine { get; private set; }
        public System.Drawing.Color AppointmentDefaultBackgroundColor { get; private set; }
        public System.Drawing.Color Inlay { get; private set; }
        public System.Drawing.Color ColorActiveCells { get; private set; }
        public System.Drawing.Color ColorInactiveCells { get; private set; }
        public System.Drawing.Color ColorSelectedCells { get; private set; }
        public System.Drawing.Color Sizer { get; private set; }

        public static void Initialize(
            Forms.ControlContainer container)
        {
            if (container == null)
            {
                throw new ArgumentNullException(nameof(container));
            }

            // Returns early, so the colors from the first container stay in effect and any
            // container passed later is ignored.
            if (instance != null)
            {
                return;
            }

            // Gets the skin's calendar style for the Today indication; only its background color
            // is used, as the appointment default.
            var calendarStyle = container.Skin.ControlSkin.GetCalendarStyle
                (Skin.CalendarIndication.Today);

            // The object initializer sets the private setters, so these values can't be changed
            // after Initialize.
            instance = new ColorSettings
            {
                Sizer = container.App.CurrentStyle.Colors.GetColor("Sizer"),
                Inlay = container.App.CurrentStyle.Colors.GetColor("Inlay"),
                AppointmentDefaultBackgroundColor = calendarStyle.BackgroundColor,
                ColorActiveCells = System.Drawing.Color.FromArgb(255, 255, 255),
                ColorInactiveCells = System.Drawing.Color.FromArgb(230, 230, 230),
                ColorSelectedCells = System.Drawing.Color.FromArgb(77, 130, 184),
                PreOrPostProcessingLine = System.Drawing.Color.FromArgb(128, 128, 128),
                SelectedValue = System.Drawing.Color.FromArgb(255, 220, 235, 255),
                TodayInDateNavigator = System.Drawing.Color.FromArgb(77, 130, 184),
                BackColorDateNavigator = System.Drawing.Color.FromArgb(222, 226, 230),
                TodayForeColorInDateNavigator = System.Drawing.Color.FromArgb(255, 255, 255),
                SelectedForeColorInDateNavigator = System.Drawing.Color.FromArgb(000, 000, 000),
            };
        }
    }
}
