/*
 * Defines the contract for objects that style a view: Init stores the skin and back colour, and
 * ApplyStyle later reads them to set up a particular view.
 */
namespace Nortavex.Controls.Style
{
    using System.Drawing;


    using OblaTec.BW2Browser.Skin;

    /// <summary>
    /// The in modifier allows a manager for a base view type to be used where a manager for a
    /// derived type is expected.
    /// </summary>
    public interface IViewStyleManager<in TView>
    {
        #region Public Methods and Operators

        void ApplyStyle(TView view);

        void Init(ISkin skin, Color backColor);

        #endregion
    }

    abstract class ViewStyleManager<TView> : IViewStyleManager<TView>
        where TView : System.ComponentModel.Component
    {
        #region Public Methods and Operators

        /// <summary>
        /// Skin stays null until this runs, and every ApplyStyle override dereferences Skin, so
        /// Init must come first.
        /// </summary>
        public virtual void Init(ISkin skin, Color backColor)
        {
            this.Skin = skin;
            this.BackColor = backColor;
        }

        public abstract void ApplyStyle(TView view);

        protected ISkin Skin { get; private set; }

        protected Color BackColor { get; private set; }
        #endregion

    }
}
