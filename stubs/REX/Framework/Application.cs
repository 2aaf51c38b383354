// Replacement of the extension framework's application interfaces (Autodesk.REX.Framework): extensions, their commands and events, standard extensions.
using System;
using System.Collections.Generic;

namespace Autodesk.REX.Framework
{
    public enum REXCommandType
    {
        Run,
        QueryInterface,
    }

    /// <summary>A command sent to an extension: its kind and what it is about.</summary>
    public class REXCommand
    {
        public REXCommand(REXCommandType commandType) : this(commandType, "") { }

        public REXCommand(REXCommandType commandType, string commandObject)
        {
            CommandType = commandType;
            CommandObject = commandObject ?? "";
        }

        public REXCommandType CommandType { get; }

        public string CommandObject { get; }
    }

    /// <summary>An event the host passes on to an extension; none is sent here.</summary>
    public class REXEvent { }

    public interface IREXApplication
    {
        /// <summary>The command's result; null for a command the extension does not know.</summary>
        object Command(ref REXCommand commandStruct);

        object Control();
    }

    public interface IREXApplication2 : IREXApplication
    {
        bool Create(ref REXContext appContext);
        bool Create(ref REXApplicationContext appContext);
        bool Modal(ref REXContext appContext);
        bool Modal(ref REXApplicationContext appContext);
        bool Show();
        object Event(ref REXEvent eventStruct);
        void Close();
    }

    /// <summary>The framework's own common library of an extension; nothing of it is used here.</summary>
    public interface IREXLocalCommon { }

    /// <summary>A loaded extension.</summary>
    public class REXApplicationInstance
    {
        internal REXApplicationInstance(IREXApplication2 extension)
        {
            Extension = extension;
        }

        /// <summary>Null once freed.</summary>
        public IREXApplication2 Extension { get; private set; }

        /// <summary>Closes the extension and lets it go.</summary>
        public void FreeExtension()
        {
            Extension?.Close();
            Extension = null;
        }
    }

    /// <summary>Loads the standard extensions the framework brings along, by module name.</summary>
    public static class REXAccessibility
    {
        private static readonly Dictionary<string, Func<IREXApplication2>> StandardExtensions =
            new Dictionary<string, Func<IREXApplication2>>(StringComparer.OrdinalIgnoreCase)
            {
                ["DReinfDesign"] = () => new global::REX.API.Interfaces.REXReinforcementDesignExtension(),
            };

        /// <summary>A new instance of the module's extension; null for a module there is none of.</summary>
        public static REXApplicationInstance LoadStandardExtension(string moduleName) =>
            StandardExtensions.TryGetValue(moduleName ?? "", out var create) ? new REXApplicationInstance(create()) : null;
    }
}
