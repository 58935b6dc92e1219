/*
 * Bit flags for where a command shows; combine them with bitwise OR.
 */
using System;

namespace Nortavex.CPortalIntegration.DocumentManagement.Commands
{
    [Flags]
	public enum CommandVisibilityModes
	{
		None		= 0,		// hidden everywhere
		FormActions =	1,
		FormToolbar =	2,
		ContextMenu =	4,
		Ribbon		=	8,
	}
}
