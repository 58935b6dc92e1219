/*
 * Builds a popup context menu out of items created under a parent MenuItem. Each Add method except
 * AddCommandToMenuItem creates the item through the parent menu's Add and also appends it to a
 * private MenuBar, which ShowContextMenu pops up at a screen point. Command-backed items take key,
 * caption, picture and tooltip from a TextEditorCommand, and their Enabled state comes from its
 * CanExecute at creation time. ClearContextMenu empties both the bar and the parent menu so the
 * menu can be rebuilt. Dispose clears everything and then drops both references.
 */
using OblaTec.BW2Browser.Tools;
using Nortavex.Controls.TextEditor.TextEditorCommands;
using System.Drawing;

namespace Nortavex.Controls.TextEditor
{
    public class ContextMenuManager
    {
        /// <summary>
        /// Parent menu that owns the created items; ClearContextMenu also wipes its custom data.
        /// </summary>
        private MenuItem m_Menu;
        /// <summary>
        /// Popup bar that is actually shown; separators, GetMenuItemsCount and GetMenuItems all
        /// reflect this bar, not the parent menu.
        /// </summary>
        private MenuBar m_ContextMenu;
        public ContextMenuManager(MenuItem parentMenu)
        {
            m_Menu = parentMenu;
            m_ContextMenu = new MenuBar();
        }

        public MenuItem AddCommand(
            TextEditorCommand command,
            MenuItem.OnClickEventHandler onClick)
        {
            // A null command adds nothing and yields null, so callers can pass commands that may
            // be absent.
            if (command != null)
            {
                MenuItem result = m_Menu.Add(command.Key, command.Caption, command.PictureID, command.Tooltip);
                // Enabled is evaluated only here, so a later change in CanExecute is not reflected
                // until the menu is cleared and rebuilt.
                result.Enabled = command.Command.CanExecute();
                if (onClick != null)
                {
                    result.OnClick += onClick;
                }
                m_ContextMenu.Add(result);
                return result;
            }
            return null;
        }

        public MenuItem AddCommandButton(
            TextEditorCommand command,
            MenuItem.OnClickEventHandler onClick)
        {
            if (command != null)
            {
                // Button-style checkbox item that starts unchecked.
                MenuItem result = m_Menu.Add(
                    command.Key,
                    CheckBoxMenuItem.CheckBoxStyle.Button,
                    false,
                    command.Caption,
                    command.PictureID,
                    command.Tooltip);
                result.Enabled = command.Command.CanExecute();
                if (onClick != null)
                {
                    result.OnClick += onClick;
                }
                m_ContextMenu.Add(result);
                return result;
            }
            return null;
        }

        /// <summary>
        /// Takes caption, tooltip, pictureID but forwards them to Add as caption, pictureID,
        /// tooltip; keep that order when editing.
        /// </summary>
        public MenuItem AddMenuItem(
            string key,
            string caption,
            string tooltip,
            string pictureID)
        {
            MenuItem result = m_Menu.Add(key, caption, pictureID, tooltip);
            m_ContextMenu.Add(result);
            return result;
        }

        /// <summary>
        /// Tooltip and picture default to empty strings; check sets the initial checked state.
        /// </summary>
        public MenuItem AddCheckMenuItem(
             string key,
             bool check,
             string caption,
             string tooltip = "",
             string pictureID = "")
        {
            MenuItem result = m_Menu.Add(
                key,
                CheckBoxMenuItem.CheckBoxStyle.CheckBox,
                check,
                caption,
                pictureID,
                tooltip);
            m_ContextMenu.Add(result);
            return result;
        }

        /// <summary>
        /// Nests the command under the given item instead of the parent menu and does not add it to
        /// the popup bar, so it is not counted by GetMenuItemsCount; command is dereferenced
        /// without a null check.
        /// </summary>
        public MenuItem AddCommandToMenuItem(
            MenuItem menuItem,
            TextEditorCommand command,
            MenuItem.OnClickEventHandler onClick)
        {
            MenuItem result = menuItem.Add(command.Key, command.Caption, command.PictureID, command.Tooltip);
            result.Enabled = command.Command.CanExecute();
            if (onClick != null)
            {
                result.OnClick += onClick;
            }
            return result;
        }

        public MenuItem AddMenuItem(
            string key,
            string caption,
            string tooltip,
            string pictureID,
            MenuItem.OnClickEventHandler onClick)
        {
            MenuItem result = m_Menu.Add(key, caption, pictureID, tooltip);
            if (onClick != null)
            {
                result.OnClick += onClick;
            }
            m_ContextMenu.Add(result);
            return result;
        }

        /// <summary>
        /// The separator exists only in the popup bar; the parent menu gets none.
        /// </summary>
        public void AddSeparator()
        {
            m_ContextMenu.AddSeparator();
        }

        public void ClearContextMenu()
        {
            m_ContextMenu.Clear();
            m_Menu.Clear();
            m_Menu.ClearCustomData();
        }

        public void ShowContextMenu(Point pos)
        {
            m_ContextMenu.ShowPopUp(pos);
        }

        public int GetMenuItemsCount()
        {
            return m_ContextMenu.Count;
        }

        public MenuItem[] GetMenuItems()
        {
            return m_ContextMenu.GetItems();
        }

        /// <summary>
        /// Both fields are null afterwards, so any further call on this instance throws
        /// NullReferenceException.
        /// </summary>
        public void Dispose()
        {
            ClearContextMenu();
            m_ContextMenu = null;
            m_Menu = null;
        }
    }
}
