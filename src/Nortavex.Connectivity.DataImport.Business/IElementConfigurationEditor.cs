/*
 * Contract for an editor that holds and validates an entry's configuration XML.
 */
using System;

namespace Nortavex.Connectivity.DataImport
{
    public interface IElementConfigurationEditor
    {
        Boolean ValidateConfiguration();

        String ConfigurationXml { get; set; }
    }
}
