using System;
using System.Collections.Generic;
using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.PlantToolsCommon
{
   /// <summary>
   /// Represent a collection of arguments passed as a command line
   /// </summary>
   public class CmdLineArguments
   {
      CmdLineArgumentsDefinition m_argsDef;
      Dictionary<string, string> m_argumentValues = new Dictionary<string, string>(StringComparer.InvariantCultureIgnoreCase);

      /// <summary>
      /// Class constructor
      /// </summary>
      /// <param name="argDef">The
      /// command line arguments definition</param>
      /// <param name="args">The arguments to parse to populate the parsed arguments object</param>
      public CmdLineArguments(CmdLineArgumentsDefinition argDef, string[] args)
      {
         m_argsDef = argDef;

         // An empty command line is rejected even when no option is mandatory.
         if (args == null || args.Length == 0)
         {
            throw new ArgumentException(Resources.PlantToolsCommon.NullOrEmptyParameter, "args");
         }

         for (int i = 0; i < args.Length; i++)
         {
            string arg = args[i];
            ArgumentType argType = m_argsDef.GetArgumentType(arg);

            if (argType != null)
            {
               string argValue = null;

               // An option that takes a value consumes the next token, whatever it is, even
               // another option name. As the last token it gets null, which the check below
               // reports.
               if (argType.ValueRequired && i + 1 < args.Length)
               {
                  argValue = args[i + 1];
                  // Handle values enclosed in quotes
                  if (argValue.Length > 1 && argValue.StartsWith("\"") && argValue.EndsWith("\""))
                  {
                     // Strips one pair of surrounding quotes, so "C:\x" becomes C:\x. A lone quote
                     // character is kept because the length must exceed 1.
                     argValue = argValue.Substring(1, argValue.Length - 2);
                  }
                  i++;
               }
               // The key is the defined spelling. An option given twice, in any case, makes
               // Dictionary.Add throw ArgumentException.
               m_argumentValues.Add(argType.Name, argValue);
            }
            else
            {
               // Found unknown argument!
               throw new CmdLineArgumentsException(string.Format(Resources.PlantToolsCommon.Msg_UnknownCommandLineArgument, arg));
            }
         }

         // Validate mandatory arguments
         foreach (ArgumentType argType in m_argsDef.ArgumentTypes)
         {
            // These checks run only after every token is parsed, so an unknown option is reported
            // before a missing one.
            if (argType.IsMandatory && !m_argumentValues.ContainsKey(argType.Name))
            {
               throw new CmdLineArgumentsException(string.Format(Resources.PlantToolsCommon.Msg_CommandLineArgMissing, argType.Name));
            }

            // A present option with a null or empty value fails here. A quoted empty token ("")
            // becomes empty after stripping and counts too.
            if (argType.ValueRequired && m_argumentValues.ContainsKey(argType.Name) && string.IsNullOrEmpty(m_argumentValues[argType.Name]))
            {
               throw new CmdLineArgumentsException(string.Format(Resources.PlantToolsCommon.Msg_CommandLineArgValueRequired, argType.Name));
            }
         }

      }

      /// <summary>
      /// Get the value associated with an argument name
      /// </summary>
      /// <param name="argName">The argument name</param>
      /// <returns>The value associated with the argument name</returns>
      public string GetArgumentValue(string argName)
      {
         // Lookups ignore case. An absent option and a flag without a value both return null, so
         // use IsArgumentPresent to tell them apart.
         if (m_argumentValues.ContainsKey(argName))
         {
            return m_argumentValues[argName];
         }

         return null;
      }

      /// <summary>
      /// Check if an argument is present in the arguments collection
      /// </summary>
      /// <param name="argName">The argument name to look for</param>
      /// <returns>True if the argument name is present in the argument collection</returns>
      public bool IsArgumentPresent(string argName)
      {
         return m_argumentValues.ContainsKey(argName);
      }
   }
}
