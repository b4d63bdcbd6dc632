/*
 * Turns a runtime Type into the C# spelling of its full name, expanding generic types recursively,
 * and escapes text for use inside string literals. WriterToReflection derives from it to reuse
 * both helpers when it emits source.
 */
using System;
using System.Text;
using ElviRa.EntityStorage.Generator.Entities;

namespace ElviRa.EntityStorage.Generator
{
    public class BaseCSWriter
    {
        public static string ResolveTypeName(Type inputType)
        {
            if (inputType.IsGenericType)
            {
                Type genType = inputType.GetGenericTypeDefinition();
                Type[] genericArgs = genType.GetGenericArguments();
                // The CLR name of a generic definition ends in a backtick and the arity, e.g.
                // System.Collections.Generic.Dictionary`2. Removing "`2" leaves the bare name, and
                // the argument list is appended after it.
                string rawName = genType.FullName.Replace("`" + genericArgs.Length, "");

                var sb = new StringBuilder();
                sb.Append(rawName);
                sb.Append("<");
                bool afterFirst = false;
                // Arguments come from the closed type, not the definition, and each is resolved
                // recursively. So Dictionary<string,int> becomes
                // System.Collections.Generic.Dictionary<System.String,System.Int32>.
                foreach (Type t in inputType.GetGenericArguments())
                {
                    if (afterFirst)
                    {
                        sb.Append(",");
                    }
                    else
                    {
                        afterFirst = true;
                    }
                    sb.Append(ResolveTypeName(t));
                }
                sb.Append(">");

                return sb.ToString();
            }

            return inputType.FullName;
        }

        /// <summary>
        /// Escapes backslashes and double quotes so the text can stand inside a C# string literal.
        /// </summary>
        protected static string EscapeLiteral(string text)
        {
            return text.Replace("\\", "\\\\").Replace("\"", "\\\"");
        }

    }
}
