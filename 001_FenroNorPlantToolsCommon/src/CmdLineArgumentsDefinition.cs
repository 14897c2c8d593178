using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;

namespace FenroNor.PlantToolsCommon
{
   /// <summary>
   /// Represent the command line definition.
   /// </summary>
   public class CmdLineArgumentsDefinition
   {
      /// <summary>
      /// List of argument types
      /// </summary>
      List<ArgumentType> m_argumentTypes = new List<ArgumentType>();

      #region Public properties

      /// <summary>
      /// Get the list of argument types of this definition
      /// </summary>
      internal ReadOnlyCollection<ArgumentType> ArgumentTypes
      {
         // Returns a read-only wrapper over the list. Callers see later additions but cannot add
         // or remove types through it.
         get { return m_argumentTypes.AsReadOnly(); }
      }

      #endregion

      #region Public methods

      /// <summary>
      /// Add an argument type
      /// </summary>
      /// <param name="argName">The argument name</param>
      /// <param name="isMandatory">True if the argument is mandatory</param>
      /// <param name="valueRequired">True if the argument requires a value</param>
      public void AddArgumentType(string argName, bool isMandatory, bool valueRequired)
      {
         // Adding a name that already exists, in any letter case, updates its flags instead of
         // adding a duplicate. The first spelling is kept.
         ArgumentType argType = GetArgumentType(argName);

         if (argType == null)
         {
            argType = new ArgumentType(argName);
            m_argumentTypes.Add(argType);
         }
         argType.IsMandatory = isMandatory;
         argType.ValueRequired = valueRequired;

      }

      #endregion

      #region Internal methods

      /// <summary>
      /// Searches the list in order, ignoring case. Returns null when no type with that name is
      /// defined.
      /// </summary>
      internal ArgumentType GetArgumentType(string name)
      {
         foreach (ArgumentType argType in m_argumentTypes)
         {
            if (argType.Name.Equals(name, StringComparison.InvariantCultureIgnoreCase))
            {
               return argType;
            }
         }

         return null;
      }

      #endregion
   }
}
