using OblaTec.BW2Global;
namespace Nortavex.Connectivity.DataImport
{
	/// <summary>
	/// This exception will be raised by the connectivity data import plug-in in cases like: 
	/// "The import profile could not be found." or "The import operation was aborted." etc.
	/// </summary>
	public class ConnectivityDataImportException : BW2Exception
	{
		/// <summary>
		/// Key of the error title, not display text; it is handed to the host as given.
		/// </summary>
		public override string Title
		{
			get { return "Connectivity.Import.InteractiveErrorTitle"; }
		}

		public override bool IsExclamation
		{
			get { return true; }
		}

		/// <summary>
		/// The name is passed unchanged to the base exception.
		/// </summary>
		public ConnectivityDataImportException(string name)
			: base(name)
		{
		}
	}
}
