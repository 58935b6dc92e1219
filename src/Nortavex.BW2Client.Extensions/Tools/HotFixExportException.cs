/*
 * Validation error raised by the hot fix export, marked as an exclamation through IsExclamation.
 */
using OblaTec.BW2Browser;
using OblaTec.BW2Global;

namespace Nortavex.BW2Client.Extensions.Tools;

public class HotFixExportException : BW2Exception
{
    public override bool IsExclamation => true;

    public HotFixExportException(string name)
        : base(name)
    {
    }
}
