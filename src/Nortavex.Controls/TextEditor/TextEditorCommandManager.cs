/*
 * Keeps a key-indexed map of rich-edit commands and registers their keyboard shortcuts as commands
 * are added or removed. A command with a real RichEditCommandId gets its shortcut bound directly
 * on the RichEditControl. A command whose Id is None gets its shortcut registered on the owning
 * editor under the command's key.
 */
using System;
using System.Collections.Generic;
using DevExpress.XtraRichEdit;
using OblaTec.BW2Browser.BusinessObjects;
using Nortavex.Controls.TextEditor.TextEditorCommands;
using DevExpress.XtraRichEdit.Commands;

namespace Nortavex.Controls.TextEditor
{
    public class TextEditorCommandManager
    {
        protected TextEditorControl m_Owner;
        protected RichEditControl m_Control;
        protected BusinessItem m_bItem;
        protected Dictionary<string, TextEditorCommand> m_Commands;

        /// <summary>
        /// Starts with an empty command map; shortcuts are registered only as commands are added.
        /// </summary>
        public TextEditorCommandManager(TextEditorControl owner, RichEditControl control, BusinessItem bItem)
        {
            m_Owner = owner;
            m_Control = control;
            m_bItem = bItem;
            m_Commands = new Dictionary<string, TextEditorCommand>();
        }

        /// <summary>
        /// Builds a command and adds it under commandKey; Dictionary.Add throws if the key is
        /// already present. A Shortcut object is created only if the key or the modifier is not
        /// Keys.None.
        /// </summary>
        public TextEditorCommand CreateCommand(RichEditCommand command,
                                               string commandKey, string caption,
                                               string tooltip, string pictureID,
                                               System.Windows.Forms.Keys shortcutKey, System.Windows.Forms.Keys shortcutModifier)
        {
            TextEditorCommand commandObj = new TextEditorCommand();
            commandObj.Command = command;
            commandObj.Key = commandKey;
            commandObj.Caption = caption;
            commandObj.Tooltip = tooltip;
            commandObj.PictureID = pictureID;
            if (!(shortcutKey == System.Windows.Forms.Keys.None && shortcutModifier == System.Windows.Forms.Keys.None))
            {
                commandObj.Shortcut = new Shortcut();
                commandObj.Shortcut.Key = shortcutKey;
                commandObj.Shortcut.Modifier = shortcutModifier;
            }
            SetShortcut(commandObj);
            m_Commands.Add(commandKey, commandObj);
            return commandObj;
        }

        /// <summary>
        /// Registers the shortcut before adding the command, so a duplicate key throws after the
        /// shortcut has already been set.
        /// </summary>
        public void AddCommand(TextEditorCommand command)
        {
            SetShortcut(command);
            m_Commands.Add(command.Key, command);
        }

        /// <summary>
        /// An unknown key is ignored; otherwise the shortcut is removed from the control before the
        /// command leaves the map.
        /// </summary>
        public void RemoveCommand(string key)
        {
            if (m_Commands.ContainsKey(key))
            {
                UnSetShortcut(m_Commands[key]);
                m_Commands.Remove(key);
            }
        }

        private void SetShortcut(TextEditorCommand command)
        {
            // For an owner shortcut, key and modifier are combined into one Keys value, for
            // example Keys.B | Keys.Control.
            if (command.Shortcut != null)
            {
                // cannot assign the shortcut to the command if the command is not assigned to any control
                if (command.Command.Id.Equals(RichEditCommandId.None))
                    m_Owner.AddShortcut(command.Shortcut.Key | command.Shortcut.Modifier, command.Key);
                else
                    m_Control.AssignShortcutKeyToCommand(command.Shortcut.Key, command.Shortcut.Modifier, command.Command.Id);
            }
        }

        private void UnSetShortcut(TextEditorCommand command)
        {
            // Removes the key and modifier binding from the RichEditControl only.
            if (command.Shortcut != null) m_Control.RemoveShortcutKey(command.Shortcut.Key, command.Shortcut.Modifier);
        }

        /// <summary>
        /// Returns the Command with this key if available; null otherwise.
        /// </summary>
        public TextEditorCommand GetCommand(string key)
        {
            if (m_Commands.ContainsKey(key)) return m_Commands[key];
            else return null;
        }

        /// <summary>
        /// Clears all Commands.
        /// </summary>
        public void ClearCommands()
        {
            // Only the map is emptied; unlike RemoveCommand, this makes no shortcut calls.
            m_Commands.Clear();
        }
    }
}
