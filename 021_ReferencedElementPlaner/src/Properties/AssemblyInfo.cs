using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Referenced_Element_Planer.Tests")]
