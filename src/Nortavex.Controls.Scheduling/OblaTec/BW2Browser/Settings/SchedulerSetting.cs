/*
 * Exposes fixed scheduler display defaults: the Tahoma font family, 6.5-point ruler text,
 * 8.5-point appointment text and 07:00 as the default top row time. Initialize creates the single
 * instance once, and Instance throws InvalidOperationException if it is read before that.
 */
using System;

namespace OblaTec.BW2Browser.Settings
{
    public class SchedulerSetting
    {
        private readonly string _fontFamilyName = "Tahoma";
        private readonly float _rulerFontSize = 6.5f;
        private readonly float _appointmentFontSize = 8.5f;
        /// <summary>
        /// TimeSpan(7, 0, 0) is seven hours after midnight, which is 07:00.
        /// </summary>
        private readonly TimeSpan _defaultTopRowTime = new TimeSpan(7, 0, 0);

        private static SchedulerSetting instance;

        private SchedulerSetting()
        {
        }

        public static SchedulerSetting Instance
        {
            get
            {
                if (instance == null)
                {
                    throw new InvalidOperationException("SchedulerSetting not initialized");
                }

                return instance;
            }
        }

        public string FontFamilyName
        {
            get { return _fontFamilyName; }
        }

        public float RulerFontSize
        {
            get { return _rulerFontSize; }
        }

        public float AppointmentFontSize
        {
            get { return _appointmentFontSize; }
        }

        public TimeSpan DefaultTopRowTime
        {
            get { return _defaultTopRowTime; }
        }

        public static void Initialize()
        {
            // Later calls keep the first instance, so calling Initialize more than once is
            // harmless.
            if (instance != null)
            {
                return;
            }

            instance = new SchedulerSetting();
        }
    }
}
