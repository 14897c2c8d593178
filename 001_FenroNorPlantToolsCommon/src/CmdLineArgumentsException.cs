using System;
using System.Runtime.Serialization;

namespace FenroNor.PlantToolsCommon
{
   /// <summary>
   /// Custom exception class CmdLineArgumentsException
   /// </summary>
   [Serializable]
   public class CmdLineArgumentsException : Exception
   {
      /// <summary>
      /// Class constructor
      /// </summary>
      public CmdLineArgumentsException() { }

      /// <summary>
      /// Class constructor
      /// </summary>
      public CmdLineArgumentsException(string message) : base(message) { }

      /// <summary>
      /// Class constructor
      /// </summary>
      public CmdLineArgumentsException(string message, Exception inner) : base(message, inner) { }

      /// <summary>
      /// Class constructor
      /// </summary>
      protected CmdLineArgumentsException(
      System.Runtime.Serialization.SerializationInfo info,
      System.Runtime.Serialization.StreamingContext context) : base(info, context) { }
   }
}
