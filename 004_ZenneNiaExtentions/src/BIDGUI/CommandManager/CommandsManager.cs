using System.Collections.Generic;
using System.Linq;

namespace ZenneNia.Extentions.BIDGUI.CommandManager
{
    /// <summary>The commands of a BID data grid, by name.</summary>
    public class CommandsManager
    {
        public List<Command> Commands { get; private set; }

        public CommandsManager()
        {
            Commands = new List<Command>();
        }

        /// <summary>The command of that name, or null.</summary>
        public Command GetCommand(string name)
        {
            return Commands.FirstOrDefault(c => c.Name == name);
        }
    }
}
