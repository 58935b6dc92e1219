namespace Nortavex.Controls.Explorer
{
	/// <summary>
	/// Interface for view processing Business objects items
	/// </summary>
    public interface IBW2NavigationItemView : INavigationItemView
    {
        /// <summary>
        /// Initializes specified Business object information
        /// </summary>
        /// <param name="info"></param>
        void Init(BW2NavigationItemViewInfo info);

        /// <summary>
        /// Provides current where condition SQL
        /// </summary>
        /// <returns></returns>
        string GetWhereSql();

		/// <summary>
		/// Sets the where condition.
		/// </summary>
		/// <param name="sql"></param>
		void SetWhereSql(string sql);

		/// <summary>
		/// Releases the view. It is declared here because the interface does not extend
		/// IDisposable.
		/// </summary>
		void Dispose();
    }
}
