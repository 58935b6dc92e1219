using System;

namespace Nortavex
{
    /// <summary>
    /// Progress of a long operation: how far it is (<see cref="Percent"/>, a fraction from 0 to 1)
    /// and, optionally, what it is doing. A plain text is carried as an untranslated message.
    /// </summary>
    public class ProgressEventArgs : EventArgs
    {
        public ProgressEventArgs(double percent, string message)
            : this(0, 0, percent, message)
        {
        }

        public ProgressEventArgs(double percent, LocalizableMessage message)
            : this(0, 0, percent, message)
        {
        }

        public ProgressEventArgs(int current, int upperBound)
            : this(current, upperBound, (string)null)
        {
        }

        public ProgressEventArgs(int current, int upperBound, string message)
            : this(current, upperBound, Fraction(current, upperBound), message)
        {
        }

        public ProgressEventArgs(int current, int upperBound, LocalizableMessage message)
            : this(current, upperBound, Fraction(current, upperBound), message)
        {
        }

        public ProgressEventArgs(int current, int upperBound, double percent, string message)
            : this(current, upperBound, percent, string.IsNullOrEmpty(message) ? null : new LocalizableMessage(null, message))
        {
        }

        public ProgressEventArgs(int current, int upperBound, double percent, LocalizableMessage message)
        {
            this.Current = current;
            this.UpperBound = upperBound;
            this.Percent = percent;
            this.LocalizableMessage = message;
        }

        public int Current { get; }

        public int UpperBound { get; }

        /// <summary>
        /// From 0 to 1; <see cref="Current"/> / <see cref="UpperBound"/> where those are given.
        /// </summary>
        public double Percent { get; }

        /// <summary>
        /// What the operation is doing, or null.
        /// </summary>
        public LocalizableMessage LocalizableMessage { get; }

        /// <summary>
        /// <see cref="LocalizableMessage"/> untranslated, or null.
        /// </summary>
        public string Message => this.LocalizableMessage?.ToString();

        private static double Fraction(int current, int upperBound)
        {
            return upperBound == 0 ? 0d : (double)current / upperBound;
        }
    }
}
