/*
 * Holds one command-line argument's name, fixed at construction, and two settable flags: whether
 * the argument must appear and whether it takes a value.
 */
using FenroNor.PlantToolsCommon.Resources;

namespace FenroNor.PlantToolsCommon
{
   internal class ArgumentType
   {
      private string m_name;
      /// <summary>
      /// Both flags stay false until set after construction.
      /// </summary>
      private bool m_isMandatory;
      private bool m_valueRequired;

      public ArgumentType(string name)
      {
         m_name = name;
      }

      public string Name
      {
         get { return m_name; }
      }

      public bool IsMandatory
      {
         get { return m_isMandatory; }
         set { m_isMandatory = value; }
      }

      public bool ValueRequired
      {
         get { return m_valueRequired; }
         set { m_valueRequired = value; }
      }
   }
}
