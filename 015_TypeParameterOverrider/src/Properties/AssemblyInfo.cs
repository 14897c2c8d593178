using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("Type_Parameter_Overrider.Tests")]
