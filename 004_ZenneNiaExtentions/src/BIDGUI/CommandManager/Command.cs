using System;

namespace ZenneNia.Extentions.BIDGUI.CommandManager
{
    /// <summary>
    /// A named action of the BID data grid; the context menu item of the same name runs it.
    /// </summary>
    public class Command
    {
        public delegate void ExecuteHandler(object sender, EventArgs e);

        private readonly ExecuteHandler _execute;
        private readonly Func<bool> _isAvailable;

        public string Name { get; private set; }

        /// <param name="isAvailable">Whether the command is offered for the grid's current selection; null: always.</param>
        public Command(string name, ExecuteHandler execute, Func<bool> isAvailable)
        {
            Name = name;
            _execute = execute;
            _isAvailable = isAvailable;
        }

        public bool IsAvailable
        {
            get { return _isAvailable == null || _isAvailable(); }
        }

        public void Execute(object sender, EventArgs e)
        {
            if (_execute != null)
                _execute(sender, e);
        }
    }
}
