/*
 * Ordered list of commands that can be enumerated, filled through its constructors or the add
 * methods.
 */
using System.Collections;
using System.Collections.Generic;

namespace Nortavex.Business.Finance.Processing.Commands
{
    public class CommandCollection : IEnumerable<ICommand>
    {
        private readonly List<ICommand> commands;

        /// <summary>
        /// Every other constructor chains here so the list exists before anything is added.
        /// </summary>
        public CommandCollection()
        {
            commands = new List<ICommand>();
        }

        public CommandCollection(ICommand command) : this()
        {
            AddCommand(command);
        }

        public CommandCollection(IEnumerable<ICommand> commands): this()
        {
            AddCommands(commands);
        }

        /// <summary>
        /// Appends in call order; nulls and duplicates are not checked.
        /// </summary>
        public void AddCommand(ICommand command)
        {
            commands.Add(command);
        }

        public void AddCommands(IEnumerable<ICommand> commands)
        {
            this.commands.AddRange(commands);
        }

        #region IEnumerable<ICommand> Members

        /// <summary>
        /// Both enumerators walk the same list in insertion order.
        /// </summary>
        public IEnumerator<ICommand> GetEnumerator()
        {
            return commands.GetEnumerator();
        }
        #endregion

        #region IEnumerable Members

        IEnumerator IEnumerable.GetEnumerator()
        {
            return commands.GetEnumerator();
        }

        #endregion
    }
}
