/*
 * Adds an asynchronous action, taking two id arrays, to a menu item.
 */
using OblaTec.BW2Browser.Tools;
using System;
using System.Threading.Tasks;

namespace Nortavex.Business.Preview
{
	public class ActionMenuItemInfo : MenuItemInfo
	{
		public Func<long[], long[], Task> ActionTask { get; set; }
	}
}
