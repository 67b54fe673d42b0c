// Stand-in for the CAD host's runtime API (not the real product): the attributes and the
// interface by which the host finds a plug-in's commands and its entry class.
using System;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>
    /// How a command runs; the host runs every command the same way.
    /// </summary>
    [Flags]
    public enum CommandFlags
    {
        Session = 0x200000
    }

    /// <summary>
    /// Marks a method as the command typed as GlobalName.
    /// </summary>
    [AttributeUsage(AttributeTargets.Method, AllowMultiple = true)]
    public sealed class CommandMethodAttribute : Attribute
    {
        public CommandMethodAttribute(string globalName)
        {
            GlobalName = globalName;
        }

        public CommandMethodAttribute(string globalName, CommandFlags flags) : this(globalName)
        {
        }

        public string GlobalName { get; private set; }
    }

    /// <summary>
    /// Names the class the host creates and initializes when it loads the assembly.
    /// </summary>
    [AttributeUsage(AttributeTargets.Assembly)]
    public sealed class ExtensionApplicationAttribute : Attribute
    {
        public ExtensionApplicationAttribute(Type type)
        {
            Type = type;
        }

        public Type Type { get; private set; }
    }

    /// <summary>
    /// The entry class of a plug-in: Initialize after loading, Terminate when the host quits.
    /// </summary>
    public interface IExtensionApplication
    {
        void Initialize();
        void Terminate();
    }

    /// <summary>
    /// An error reported by the host's API.
    /// </summary>
    public class Exception : System.Exception
    {
        public Exception(string message) : base(message)
        {
        }
    }
}
