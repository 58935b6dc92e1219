/*
 * Declares converting remarks to preview text, where maxLength defaults to 0.
 */
namespace Nortavex.Business.Common
{
	public interface IPreviewRemarksConverter
	{
		string Convert(string source, int maxLength = 0);
	}
}
