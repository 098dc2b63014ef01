using System;
using System.Reflection;
using Reflection.Models;

namespace Digitiser.Helper_Classes
{
    /// <summary>
    /// Runs a stored command: the public static Execute of the command's class in this assembly,
    /// given the flattened parameters when it takes any, and returns its result as T.
    /// </summary>
    public static class ReflectionCommandRunner
    {
        public static T RunCommandWithParameters<T>(ReflectionCommand command)
        {
            Type type = Type.GetType(command.Command);
            if (type == null)
            {
                throw new InvalidOperationException("Unknown command handler: " + command.Command);
            }
            MethodInfo method = type.GetMethod("Execute", BindingFlags.Public | BindingFlags.Static);
            object[] parameters = method.GetParameters().Length > 0 ? new object[] { command.Parameters.ToDictionary() } : null;
            return (T)method.Invoke(null, parameters);
        }
    }
}
