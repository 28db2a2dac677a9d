// Stand-in for Elegant.Ui's commands (Elegant.Ui library): a named action that every control with the same CommandName runs when clicked.
using System;
using System.Collections.Generic;

namespace Elegant.Ui
{
    public class CommandExecutedEventArgs : EventArgs
    {
        public CommandExecutedEventArgs(object source) { Source = source; }
        /// <summary>The control that ran the command.</summary>
        public object Source { get; }
    }

    public class Command
    {
        private static readonly Dictionary<string, Command> ByName = new Dictionary<string, Command>(StringComparer.Ordinal);

        public Command(string name)
        {
            Name = name;
            lock (ByName) ByName[name] = this;
        }
        public string Name { get; }
        public event EventHandler<CommandExecutedEventArgs> Executed;

        public void Execute(object source = null) => Executed?.Invoke(this, new CommandExecutedEventArgs(source));

        /// <summary>Runs the command of that name, if one exists; returns whether it did.</summary>
        internal static bool ExecuteByName(string name, object source)
        {
            Command c;
            lock (ByName) ByName.TryGetValue(name, out c);
            c?.Execute(source);
            return c != null;
        }
    }
}
