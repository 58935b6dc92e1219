using System;
using System.Runtime.Serialization;

namespace Nortavex
{
    /// <summary>
    /// An exception whose message is a <see cref="Nortavex.LocalizableMessage"/>: the thrower
    /// fills in its values, the code that shows it translates it.
    /// </summary>
    [Serializable]
    public class LocalizableException : Exception
    {
        /// <summary>
        /// The message is the translation of <paramref name="key"/> (the key itself where there is
        /// none).
        /// </summary>
        public LocalizableException(string key)
            : this(new LocalizableMessage(key))
        {
        }

        /// <summary>
        /// The message is the translation of <paramref name="key"/> (none when null), else
        /// <paramref name="format"/>.
        /// </summary>
        public LocalizableException(string key, string format)
            : this(new LocalizableMessage(key, format))
        {
        }

        public LocalizableException(LocalizableMessage message)
        {
            this.LocalizableMessage = message ?? throw new ArgumentNullException(nameof(message));
        }

        protected LocalizableException(SerializationInfo info, StreamingContext context)
            : base(info, context)
        {
            this.LocalizableMessage = (LocalizableMessage)info.GetValue(nameof(this.LocalizableMessage), typeof(LocalizableMessage));
        }

        public LocalizableMessage LocalizableMessage { get; }

        /// <summary>
        /// The title shown with the message; empty by default.
        /// </summary>
        public virtual string Title => string.Empty;

        /// <summary>
        /// True where the message is shown as an exclamation rather than an error.
        /// </summary>
        public virtual bool IsExclamation => false;

        /// <summary>
        /// The untranslated text with the values filled in so far.
        /// </summary>
        public override string Message => this.LocalizableMessage.ToString();

        public override void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            base.GetObjectData(info, context);
            info.AddValue(nameof(this.LocalizableMessage), this.LocalizableMessage);
        }
    }
}
