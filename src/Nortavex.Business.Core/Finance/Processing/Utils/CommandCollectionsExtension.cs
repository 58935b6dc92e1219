/*
 * Helpers that treat a list of command collections as a queue, always adding to the last
 * collection. AddCommandIfNotExists first scans every collection for a command of a compatible
 * type. It compares types only, not contents.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Nortavex.Business.Finance.Processing.Commands;

namespace Nortavex.Business.Finance.Processing.Utils
{
    internal static class CommandCollectionsExtension
    {
        public static void AddCommand(this List<CommandCollection> commandCollections, ICommand command)
        {
            // An empty list gets its first collection here, so callers never have to seed one.
            if(commandCollections.Count == 0) { commandCollections.Add(new CommandCollection()); }
            commandCollections.Last().AddCommand(command);
        }

        public static void AddCommandIfNotExists(this List<CommandCollection> commandCollections, ICommand command)
        {
            Type commandType = command.GetType();
            foreach (var commandCollection in commandCollections)
            {
                foreach (var commandItem in commandCollection)
                {
                    // Skips when an existing command's type is the new command's type or one of
                    // its base types. An existing ClearCreditorDocumentsCommand therefore blocks
                    // the cost-reduction variant, but not the reverse.
                    if (commandItem.GetType().IsAssignableFrom(commandType)) { return; }
                }
            }

            AddCommand(commandCollections, command);
        }
    }
}
