using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("DalroMex.Tests")]
