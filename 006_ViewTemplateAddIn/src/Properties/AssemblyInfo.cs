using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("ViewTemplate_Add_In.Tests")]
